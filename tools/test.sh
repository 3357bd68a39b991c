#!/usr/bin/env bash
# Builds everything and runs all tests under Mono (MONO_IOMAP=all, on an X display: Xvfb when none is set).
set -e
top=$(cd "$(dirname "$0")/.." && pwd)
cd "$top"
export MONO_IOMAP=all
if [ -z "$DISPLAY" ]; then
    Xvfb :97 -screen 0 1280x1024x24 >/dev/null 2>&1 &
    trap 'kill $!' EXIT
    export DISPLAY=:97
    sleep 1
fi
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
status=0
rm -f tests/*.results.xml
# Every run starts from no saved settings, as on a new machine: the runner's own user.config goes first.
rm -rf "${XDG_DATA_HOME:-$HOME/.local/share}/.NET Foundation/"xunit.console.exe_*
for proj in tests/*.Tests/*.vbproj; do
    dotnet build -nologo -v q "$proj"
    name=$(basename "$proj" .vbproj)
    mono "$runner" "$(dirname "$proj")/bin/Debug/net48/$name.dll" -noappdomain -xml "tests/$name.results.xml" || status=1
done
exit $status
