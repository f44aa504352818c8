#!/usr/bin/env bash
# Builds CoServer and runs its tests against a freshly made database.
set -euo pipefail
cd "$(dirname "$0")/.."
. scripts/db.sh
dotnet test tests/CoServer.Tests.vbproj "$@"
