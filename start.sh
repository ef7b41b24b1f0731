#!/bin/bash
# Starts the program (login window PLoginForm1) under Mono against the local MariaDB.
set -e
cd "$(dirname "$0")"
bash stubs/iniciar-servicios.sh
bash stubs/kepler/iniciar.sh
# ./start.sh              -> checador (login window)
# ./start.sh administrativo -> 002_SistemaAdministrativo (complaints list)
if [ "${1:-}" = "administrativo" ]; then proyecto=002_SistemaAdministrativo/src; exe=SistemaAdministrativo.exe
else proyecto=001_checador/src; exe=checador.exe; fi
dotnet build "$proyecto" -nologo -v q
# Saved connections live in C:\ruta in the code; here CHECADOR_RUTA points them at a folder of
# this machine, seeded with the default local connection.
export CHECADOR_RUTA="${CHECADOR_RUTA:-$HOME/.checador}"
mkdir -p "$CHECADOR_RUTA"
[ -f "$CHECADOR_RUTA/conexiones.json" ] || [ -f "$CHECADOR_RUTA/cadena.var" ] ||
  printf 'server=127.0.0.1\nport=3306\nuser=root\npassword=CHANGE_ME\ndatabase=checador\n' > "$CHECADOR_RUTA/cadena.var"
export PATH="$PWD/stubs/windows:$PATH" MONO_IOMAP=all
cd "$proyecto/bin/Debug/net48"
if [ -n "${DISPLAY:-}" ]; then exec mono "$exe"; else exec xvfb-run -a -s "-screen 0 1280x900x24" mono "$exe"; fi
