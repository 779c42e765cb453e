#!/usr/bin/env bash
# Builds and runs the tests against PostgreSQL and the SQL Server stand-in, then stops the stand-in.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/start-database.sh
trap 'kill "$(cat stubs/SqlServerStandIn/standin.pid)" 2>/dev/null || true' EXIT
dotnet test tests/QuavaLorTests
