#!/bin/bash
# Builds every part and runs every test, starting the servers the tests need.
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
cd "$ROOT"
export MONO_IOMAP=all
bash scripts/test-libs.sh
bash scripts/db.sh
sh scripts/solr.sh
sh scripts/ftp.sh
dotnet test tests/LORVATIA.Tests/LORVATIA.Tests.vbproj
