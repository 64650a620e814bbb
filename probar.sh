#!/usr/bin/env bash
# Compila el programa, los stand-ins y los tests, levanta stand-ins propios con datos nuevos y corre
# todos los tests (dotnet test sobre Mono). Al final los detiene.
set -uo pipefail
cd "$(dirname "$0")"
source ./standins.sh
export MONO_IOMAP=all
compilar_standins || exit 1
for puerto in 11433 18443 12525; do
  escuchando $puerto && { echo "El puerto $puerto ya está en uso: los tests levantan ahí sus propios stand-ins."; exit 1; }
done
PRUEBA="$(mktemp -d /tmp/pelbenia-tests.XXXXXX)"
detener() { kill $(cat "$PRUEBA/sql/pid" "$PRUEBA/web/pid" "$PRUEBA/smtp.pid" 2>/dev/null) 2>/dev/null; rm -rf "$PRUEBA"; }
trap detener EXIT
levantar 11433 "$PRUEBA/sql" "$SQL_DLL" "$PRUEBA/sql.log"
levantar 18443 "$PRUEBA/web" "$WEB_DLL" "$PRUEBA/web.log"
# Se mantiene también el certificado del stand-in de iniciar.sh, si lo hay.
confiar "$PRUEBA/web/cert.pem" "${XDG_DATA_HOME:-$HOME/.local/share}/PelbeNia-standins/web/cert.pem"
# Modo SMTP del correo: un servidor SMTP real (aiosmtpd) que escribe cada mensaje en su log.
/usr/bin/python3 -u -m aiosmtpd -n -l localhost:12525 > "$PRUEBA/smtp.log" 2>&1 &
echo $! > "$PRUEBA/smtp.pid"
# Los archivos temporales de los tests (PDF, pedidos de certificado) quedan en la carpeta de la corrida.
mkdir -p "$PRUEBA/tmp"
export TMPDIR="$PRUEBA/tmp"
export SERVIDORESWEB_DLL="$WEB_DLL" SERVIDORESWEB_DATOS="$PRUEBA/web" SMTP_LOG="$PRUEBA/smtp.log"
# El test del gráfico del tablero dibuja un control de WinForms: necesita pantalla (Xvfb).
xvfb-run -a dotnet test tests/FacturadorArca.Tests.vbproj 2>&1 | tee "$PRUEBA/test.log"
rc=${PIPESTATUS[0]}
# Resumen en una línea: "N passed, N failed".
sed -nE 's/.*(Passed|Failed)! +- +Failed: +([0-9]+), +Passed: +([0-9]+).*/\3 passed, \2 failed/p' "$PRUEBA/test.log" | tail -n 1
exit $rc
