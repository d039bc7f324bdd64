#!/usr/bin/env bash
# Builds the library and passes its tests on a clean checkout: db/setup.sh installs what is missing,
# starts MariaDB and loads db/schema.sql, then dotnet test runs tests/ under Mono.
set -euo pipefail
cd "$(dirname "$0")"
bash db/setup.sh
set +e
dotnet test tests 2>&1 | tee /tmp/alrero-test.log
rc=${PIPESTATUS[0]}
set -e
# A closing line that counts, from dotnet test's summary.
sed -nE 's/.*Failed: +([0-9]+), Passed: +([0-9]+).*/\2 passed, \1 failed/p' /tmp/alrero-test.log | tail -1
exit "$rc"
