#!/usr/bin/env bash
# Arranca el programa bajo Mono (xvfb-run cuando no hay pantalla).
set -u
cd "$(dirname "$0")"
dotnet build Dalrenix.sln -nologo -v q || exit 1
cd src/bin/Debug/net48
if [ -n "${DISPLAY:-}" ]; then
    MONO_IOMAP=all exec mono Dalrenix.exe
else
    MONO_IOMAP=all exec xvfb-run -a -s "-screen 0 1280x1024x24" mono Dalrenix.exe
fi
