# Para los comandos de pruebas y de ejemplo (con source): instala socat (y gcc) si faltan y construye
# el preload de stubs/tiocm-preload.c en $PRELOAD.
if ! command -v socat >/dev/null || ! command -v gcc >/dev/null; then
    apt-get update -qq && apt-get install -y -qq socat gcc >/dev/null
fi
PRELOAD="$PWD/stubs/tiocm-preload.so"
gcc -shared -fPIC -O2 -o "$PRELOAD" stubs/tiocm-preload.c -ldl
