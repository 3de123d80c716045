#!/usr/bin/env bash
# Starts the stand-ins, builds WeldaTix and its tests, and runs the tests under Mono and Xvfb.
# The xunit runner is copied beside WeldaTix.exe, where the tests write ServerDetail.txt and ErrLog.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
export MONO_IOMAP=all
bash "$root/stubs/start-standins.sh"
dotnet build -nologo -v q -clp:ErrorsOnly "$root/tests/WeldaTix.Tests.vbproj"
cd "$root/tests/bin/Debug/net48"
rc=0
xvfb-run -a mono xunit.console.exe WeldaTix.Tests.dll -noshadow -noappdomain -xml results.xml "$@" || rc=$?
grep -o '<assembly [^>]*' results.xml | sed -E 's/.* passed="([0-9]+)" failed="([0-9]+)".*/\1 passed, \2 failed/'
exit $rc
