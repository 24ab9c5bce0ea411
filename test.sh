#!/usr/bin/env bash
# Builds the whole solution and runs all tests under Mono and Xvfb. Ends with 'N passed, N failed'.
set -u
cd "$(dirname "$0")"
dotnet build Backend.slnx -nologo -v q || exit 1
cd tests/bin/Debug/net48 || exit 1
MONO_IOMAP=all xvfb-run -a mono xunit.console.exe BackendTests.dll -noshadow | tee xunit.out
status=${PIPESTATUS[0]}
awk '/Total: /{gsub(",","");t=$3;e=$5;f=$7;s=$9} END{print (t-e-f-s) " passed, " (e+f) " failed"}' xunit.out
exit "$status"
