#!/usr/bin/env bash
# Starts the program here: builds it, starts PostgreSQL, the SQL Server stand-in and the company
# database (stubs/services.sh), then runs it under Mono with a decimal comma.
set -e
cd "$(dirname "$0")"
dotnet build src/JKImportKiP3.vbproj -v q -nologo
dotnet build stubs/SqlServer -v q -nologo
bash stubs/services.sh
LANG=pl_PL.UTF-8 MONO_IOMAP=all exec mono src/bin/Debug/net48/JKImportKiP3.exe
