#!/usr/bin/env bash
# Starts the example against the SQL Server stand-in: bash scripts/ejemplo.sh <function> [arguments...]
# The library reports errors in a message box, so it runs under xvfb-run where there is no display.
source "$(dirname "$0")/preparar.sh"
dotnet build example/CierreCajaEjemplo -nologo -v q
ejemplo=example/CierreCajaEjemplo/bin/Debug/net48/CierreCajaEjemplo.exe
if [ -n "$DISPLAY" ]; then mono "$ejemplo" "$@"; else xvfb-run -a mono "$ejemplo" "$@"; fi
