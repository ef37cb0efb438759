#!/bin/bash
# Installs what a new machine lacks (Debian's Mono, PostgreSQL), brings the database up, builds
# everything and runs every test project under Mono. Its last line is "N passed, N failed".
set -e
cd "$(dirname "$0")/.."

bash scripts/setup.sh
PGPASSWORD=obrivia psql -v ON_ERROR_STOP=1 -q -h 127.0.0.1 -U obrivia -d obrivia -f tests/test_data.sql

passed=0; failed=0; status=0
for exe in bin/OBRIVIA.Tests/OBRIVIA.Tests.exe bin/BrireZaUnitTest/BrireZaUnitTest.exe; do
    out=$(cd "$(dirname "$exe")" && mono "$(basename "$exe")" 2>&1) || status=1
    echo "$out"
    passed=$((passed + $(echo "$out" | sed -n 's/^ *succeeded: *//p' | tail -1)))
    failed=$((failed + $(echo "$out" | sed -n 's/^ *failed: *//p' | tail -1)))
done
echo "$passed passed, $failed failed"
exit $status
