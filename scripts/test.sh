#!/usr/bin/env bash
# Compila y corre las pruebas: levanta MariaDB, carga src/schema.sql en base_test (o $BASE_TEST_DB) y usa Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
db="${BASE_TEST_DB:-base_test}"
bash scripts/db.sh "$db" recrear
dotnet build tests/tests.vbproj -nologo -v q
sed -i "s/Database=[^;]*;/Database=$db;/" tests/bin/Debug/net48/tests.dll.config
export HOME="${HOME:-/root}" LANG=es_AR.UTF-8 MONO_IOMAP=all
mkdir -p "$HOME/Desktop"
runner=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472)
cd tests/bin/Debug/net48
xvfb-run -a mono "$runner/xunit.console.exe" tests.dll -noshadow "$@"
