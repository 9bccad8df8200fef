#!/usr/bin/env bash
# Sets up as host.sh says, serves the site, runs the VB tests in tests/ against it, and stops what it started.
# Ends with the line 'N passed, N failed'.
source "$(dirname "$0")/host.sh"
setup
serve
set +e
SITE_URL=$URL dotnet test tests/Tests.vbproj --nologo 2>&1 | tee "$RUN/test.log"
status=${PIPESTATUS[0]}
summary=$(grep -E '(Passed|Failed)! +- ' "$RUN/test.log" | tail -n 1)
passed=$(grep -oP 'Passed: +\K[0-9]+' <<< "$summary" || echo 0)
failed=$(grep -oP 'Failed: +\K[0-9]+' <<< "$summary" || echo 1)
echo "$passed passed, $failed failed"
[ "$status" -eq 0 ] && [ "$failed" -eq 0 ] && [ "$passed" -gt 0 ]
