#!/bin/bash
# Builds SCommLib, the chat program and their tests, and runs the tests under Mono on the
# stand-ins (stubs/), over a cable of their own.
set -e
cd "$(dirname "$0")"
export SCOMM_PORTS=$(mktemp -d)
trap 'pkill -f "link=$SCOMM_PORTS/" || true; rm -rf "$SCOMM_PORTS"' EXIT
tests="SCommLib.Tests/bin/Debug/net48/SCommLib.Tests.dll WindowsApplication1.Tests/bin/Debug/net48/WindowsApplication1.Tests.dll"
for t in $tests; do
	dotnet build -v q -nologo -clp:ErrorsOnly "$(dirname "$t")/../../.."
	stubs/lay.sh "$(dirname "$t")"
done
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe
[ -n "$DISPLAY" ] || xvfb="xvfb-run -a"
$xvfb mono "$runner" $tests -parallel none -noshadow
