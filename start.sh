#!/usr/bin/env bash
# Starts Integrador FE as its users run it, with the stand-ins of stubs/ on this machine's loopback:
# the SQL Server stand-in (port 14330, db/schema.sql and the sample data db/ejemplo.sql on first start)
# and the e-invoicing service stand-in (port 18080). The shipped appsettings.json points at port 14330.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Integrador.sln -nologo -v q
DATOS=${DATOS:-$HOME/.integrador}
mkdir -p "$DATOS"
SQL=(--port 14330 --data "$DATOS/integrador.db")
[ -f "$DATOS/integrador.db" ] || SQL+=(--script db/schema.sql --script db/ejemplo.sql)
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "${SQL[@]}" & SQLPID=$!
dotnet stubs/MiFactura/bin/Debug/net10.0/MiFactura.dll --port 18080 --data "$DATOS/mifactura" & WSPID=$!
trap 'kill $SQLPID $WSPID 2>/dev/null' EXIT
sleep 3
cd src/Sistema/bin/Debug/net48
export LANG=es_PY.UTF-8 MONO_IOMAP=all
if [ -n "${DISPLAY:-}" ]; then mono Sistema.exe; else xvfb-run -a -s "-screen 0 1600x900x24" mono Sistema.exe; fi
