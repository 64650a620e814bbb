#!/usr/bin/env bash
# Compila y arranca el programa (bajo xvfb-run cuando no hay pantalla).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build src/FacturadorArca.vbproj -nologo -v q
cd src/bin/Debug/net48
if [ -n "${DISPLAY:-}" ]; then exec mono PelbeNia.exe; else exec xvfb-run -a mono PelbeNia.exe; fi
