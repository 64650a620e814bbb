#!/usr/bin/env bash
# Funciones de los comandos iniciar.sh y probar.sh: compilan y levantan los stand-ins de stubs/
# (SQL Server y los servidores web) en los puertos y carpetas que se les den.
RAIZ="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
SQL_DLL="$RAIZ/stubs/SqlServer/bin/Debug/net10.0/SqlServerStandIn.dll"
WEB_DLL="$RAIZ/stubs/ServidoresWeb/bin/Debug/net10.0/ServidoresWeb.dll"

compilar_standins() {
  dotnet build "$RAIZ/stubs/SqlServer" -nologo -v q
  dotnet build "$RAIZ/stubs/ServidoresWeb" -nologo -v q
}

escuchando() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

# levantar PUERTO CARPETA DLL LOG: arranca el stand-in si el puerto está libre y espera a que atienda.
levantar() {
  if ! escuchando "$1"; then
    mkdir -p "$2"
    nohup dotnet "$3" "$1" "$2" > "$4" 2>&1 &
    echo $! > "$2/pid"
    for _ in $(seq 1 300); do escuchando "$1" && break; sleep 0.2; done
  fi
}

# confiar PEM...: Mono acepta los certificados de localhost de los stand-ins web.
confiar() {
  cat "$@" > "$RAIZ/.confiables.pem" 2>/dev/null
  cert-sync --user "$RAIZ/.confiables.pem" > /dev/null
}
