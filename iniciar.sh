#!/usr/bin/env bash
# Compila y arranca el programa con sus stand-ins (bajo xvfb-run cuando no hay pantalla).
set -euo pipefail
cd "$(dirname "$0")"
source ./standins.sh
export MONO_IOMAP=all
export PATH="$RAIZ/stubs/bin:$PATH"
DATOS="${XDG_DATA_HOME:-$HOME/.local/share}/PelbeNia-standins"
dotnet build src/FacturadorArca.vbproj -nologo -v q
compilar_standins
levantar 1433 "$DATOS/sql" "$SQL_DLL" "$DATOS/sql.log"
levantar 8443 "$DATOS/web" "$WEB_DLL" "$DATOS/web.log"
confiar "$DATOS/web/cert.pem"
cd src/bin/Debug/net48
if [ -n "${DISPLAY:-}" ]; then exec mono PelbeNia.exe; else exec xvfb-run -a mono PelbeNia.exe; fi
