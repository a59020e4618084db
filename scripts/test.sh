#!/usr/bin/env bash
# Builds every part, starts the services (scripts/services.sh), runs the C# and VB tests under Mono
# and prints "N passed, N failed" last.
set -uo pipefail
cd "$(dirname "$0")/.."
export RUN=${RUN:-/tmp/suite-run}
dotnet build Suite.slnx -v q -nologo || exit 1
bash scripts/services.sh stop
bash scripts/services.sh start || exit 1
export MONO_EVENTLOG_TYPE="local:$RUN/eventlog"
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
passed=0; failed=0
for dll in tests/CSharpTests/bin/Debug/net48/CSharpTests.dll tests/VBTests/bin/Debug/net48/VBTests.dll; do
    name=$(basename "$dll" .dll)
    mono "$runner" "$dll" -xml "$RUN/$name.xml"
    total=$(grep -o 'total="[0-9]*"' "$RUN/$name.xml" | head -1 | tr -dc 0-9)
    fail=$(grep -o 'failed="[0-9]*"' "$RUN/$name.xml" | head -1 | tr -dc 0-9)
    errors=$(grep -o 'errors="[0-9]*"' "$RUN/$name.xml" | head -1 | tr -dc 0-9)
    skip=$(grep -o 'skipped="[0-9]*"' "$RUN/$name.xml" | head -1 | tr -dc 0-9)
    passed=$((passed + ${total:-0} - ${fail:-0} - ${skip:-0})); failed=$((failed + ${fail:-0} + ${errors:-0}))
    [ -n "$total" ] || failed=$((failed + 1))
done
bash scripts/services.sh stop
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
