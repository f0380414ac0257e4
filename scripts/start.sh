#!/usr/bin/env bash
# Arranca el programa: levanta MariaDB (crea la base "base" la primera vez), compila y abre FrmPrincipal.
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/db.sh base
dotnet build src/base.vbproj -nologo -v q
mkdir -p "$HOME/Desktop"
LANG=es_AR.UTF-8 MONO_IOMAP=all MONO_WINFORMS_XIM_STYLE=disabled exec mono src/bin/Debug/net48/base.exe
