#!/usr/bin/env bash
# Builds the solution and runs every test (net48 tests run with Mono, windows under Xvfb).
set -euo pipefail
cd "$(dirname "$0")"
export LANG=es_PY.UTF-8 MONO_IOMAP=all DOTNET_CLI_UI_LANGUAGE=en
xvfb-run -a dotnet test Integrador.sln "$@"
