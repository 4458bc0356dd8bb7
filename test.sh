#!/usr/bin/env bash
# Instala lo que falta, construye src/, stubs/ y tests/ y pasa todas las pruebas.
set -euo pipefail
cd "$(dirname "$0")"
source stubs/serial-line.sh
LD_PRELOAD="$PRELOAD" dotnet test tests
