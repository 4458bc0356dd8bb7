#!/usr/bin/env bash
# Ejemplo contra los stand-ins: ./example.sh [número texto]
# El módem de pruebas escucha en $RUN/modem, con su carpeta de entrada en $RUN/inbox y la base de datos
# nueva en $RUN/sms.sdf (RUN es ${TMPDIR:-/tmp}/solmerel).
set -euo pipefail
cd "$(dirname "$0")"
source stubs/serial-line.sh
RUN="${TMPDIR:-/tmp}/solmerel"
mkdir -p "$RUN/inbox"
rm -f "$RUN/modem" "$RUN/sms.sdf"
dotnet build -v q --nologo example >/dev/null
dotnet build -v q --nologo stubs/ModemStandIn >/dev/null

socat "pty,raw,echo=0,link=$RUN/modem" "EXEC:dotnet $PWD/stubs/ModemStandIn/bin/Debug/net10.0/ModemStandIn.dll $RUN/inbox" &
trap 'kill $! 2>/dev/null' EXIT
while [ ! -e "$RUN/modem" ]; do sleep 0.1; done
echo "Carpeta de entrada del módem: $RUN/inbox"

LD_PRELOAD="$PRELOAD" dotnet example/bin/Debug/net10.0/SolmeRelExample.dll "$RUN/modem" "$RUN/sms.sdf" "$@"
