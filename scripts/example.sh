#!/usr/bin/env bash
# Runs the example caller against a freshly made database.
set -euo pipefail
cd "$(dirname "$0")/.."
. scripts/db.sh
dotnet run --project examples/Example.vbproj
