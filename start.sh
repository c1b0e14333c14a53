#!/usr/bin/env bash
# Arranca el sustituto de SQL Server con los datos de demostración en 127.0.0.1:14330 y luego el programa
# bajo Mono (xvfb-run cuando no hay pantalla). Al cerrar el programa se detiene el sustituto.
set -u
cd "$(dirname "$0")"
dotnet build Dalrenix.sln -nologo -v q || exit 1
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 14330 stubs/SqlServer/demo.sql &
sql=$!
trap 'kill $sql 2>/dev/null' EXIT
until (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; do sleep 0.2; done
cd src/bin/Debug/net48
if [ -n "${DISPLAY:-}" ]; then
    MONO_IOMAP=all mono Dalrenix.exe
else
    MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x1024x24" mono Dalrenix.exe
fi
