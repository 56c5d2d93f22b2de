#!/usr/bin/env bash
# Starts the example against the SQL Server stand-in: bash scripts/ejemplo.sh <function> [arguments...]
# It first puts the rows of example/CierreCajaEjemplo/Filas.sql, or of the file that FILAS names, into the stand-in's database.
# The library reports errors in a message box, so it runs under xvfb-run where there is no display.
filas=$(realpath "${FILAS:-$(dirname "$0")/../example/CierreCajaEjemplo/Filas.sql}")
source "$(dirname "$0")/preparar.sh"
PGPASSWORD=sentcierre psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p "$port" -U sentcierre -d sentcierrecaja -f "$filas"
dotnet build example/CierreCajaEjemplo -nologo -v q
ejemplo=example/CierreCajaEjemplo/bin/Debug/net48/CierreCajaEjemplo.exe
if [ -n "$DISPLAY" ]; then mono "$ejemplo" "$@"; else xvfb-run -a mono "$ejemplo" "$@"; fi
