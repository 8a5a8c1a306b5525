#!/bin/bash
# Builds every part and runs every test, starting the servers the tests need.
set -e -o pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
cd "$ROOT"
export MONO_IOMAP=all
LOG=$(mktemp)
{
    bash scripts/test-libs.sh
    bash scripts/db.sh
    sh scripts/solr.sh
    sh scripts/ftp.sh
    dotnet test tests/LORVATIA.Tests/LORVATIA.Tests.vbproj
} 2>&1 | tee "$LOG"
# One closing line over all test projects.
grep -o 'Failed: *[0-9]*, Passed: *[0-9]*' "$LOG" | awk '{f += $2; p += $4} END {print p " passed, " f " failed"}'
