#!/usr/bin/env bash
# The test command: installs what is missing, starts PostgreSQL and the SQL Server stand-in, builds and runs the tests.
source "$(dirname "$0")/preparar.sh"
dotnet test tests/SentCierreCaja.Tests -nologo
