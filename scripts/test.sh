#!/usr/bin/env bash
# Builds everything and runs all tests against a fresh database (started by scripts/startdb.sh).
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
bash "$top/scripts/startdb.sh"
dotnet test "$top/THEMEPROCBS.slnx" "$@"
