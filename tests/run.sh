#!/usr/bin/env bash
# Compila todo y corre las pruebas bajo Mono (xvfb-run: algunas pruebas abren el formulario).
# Imprime "N passed, N failed"; sale con error si falla una prueba.
set -u
cd "$(dirname "$0")/.."
dotnet build Dalrenix.sln -nologo -v q || exit 1
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
out=$(mktemp)
# Carpeta temporal propia: el programa solo entrega archivos temporales de ella (_Dat, bitácora de CPD_Grd_Url),
# y el repositorio puede estar dentro de /tmp
tmp=$(mktemp -d)
TMPDIR=$tmp MONO_IOMAP=all xvfb-run -a mono "$runner" tests/Dalrenix.Tests/bin/Debug/net48/Dalrenix.Tests.dll -noshadow "$@" 2>&1 | tee "$out"
sum=$(grep 'Total:' "$out" | tail -1)
rm -rf "$out" "$tmp"
total=$(echo "$sum" | sed -n 's/.*Total: \([0-9]*\).*/\1/p')
failed=$(echo "$sum" | sed -n 's/.*Failed: \([0-9]*\).*/\1/p')
errors=$(echo "$sum" | sed -n 's/.*Errors: \([0-9]*\).*/\1/p')
total=${total:-0}; failed=$(( ${failed:-0} + ${errors:-1} ))
echo "$(( total > failed ? total - failed : 0 )) passed, $failed failed"
[ "$total" -gt 0 ] && [ "$failed" -eq 0 ]
