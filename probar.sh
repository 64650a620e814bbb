#!/usr/bin/env bash
# Compila el programa y los tests y corre todos los tests (dotnet test sobre Mono).
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet test tests/FacturadorArca.Tests.vbproj 2>&1 | tee /tmp/probar.log
rc=${PIPESTATUS[0]}
# Resumen en una línea: "N passed, N failed".
sed -nE 's/.*(Passed|Failed)! +- +Failed: +([0-9]+), +Passed: +([0-9]+).*/\3 passed, \2 failed/p' /tmp/probar.log | tail -n 1
exit $rc
