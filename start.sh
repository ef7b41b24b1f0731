#!/bin/bash
# Starts the program (login window PLoginForm1) under Mono against the local MariaDB.
set -e
cd "$(dirname "$0")"
bash stubs/iniciar-servicios.sh
dotnet build 001_checador/src/checador.vbproj -nologo -v q
# Saved connections live in C:\ruta in the code; here CHECADOR_RUTA points them at a folder of
# this machine, seeded with the default local connection.
export CHECADOR_RUTA="${CHECADOR_RUTA:-$HOME/.checador}"
mkdir -p "$CHECADOR_RUTA"
[ -f "$CHECADOR_RUTA/conexiones.json" ] || [ -f "$CHECADOR_RUTA/cadena.var" ] ||
  printf 'server=127.0.0.1\nport=3306\nuser=root\npassword=CHANGE_ME\ndatabase=checador\n' > "$CHECADOR_RUTA/cadena.var"
export PATH="$PWD/stubs/windows:$PATH" MONO_IOMAP=all
cd 001_checador/src/bin/Debug/net48
if [ -n "${DISPLAY:-}" ]; then exec mono checador.exe; else exec xvfb-run -a -s "-screen 0 1280x900x24" mono checador.exe; fi
