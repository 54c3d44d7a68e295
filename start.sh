#!/usr/bin/env bash
# Starts the program: first the SQL Server stand-in with the company databases kept in
# stubs/SqlServer/data, then the program, under Xvfb where no display is set.
set -eu
cd "$(dirname "$0")"
dotnet build stubs/SqlServer -v q -nologo
dotnet build src -v q -nologo
serwer=$(bash stubs/SqlServer/start 14330 "$PWD/stubs/SqlServer/data")
trap 'kill $serwer' EXIT
export LANG=pl_PL.UTF-8 MONO_IOMAP=all
if [ -n "${DISPLAY:-}" ]; then
  mono src/bin/Debug/net48/JKImportVATEPP.exe
else
  xvfb-run -a -s "-screen 0 1400x900x24" mono src/bin/Debug/net48/JKImportVATEPP.exe
fi
