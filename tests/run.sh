#!/usr/bin/env bash
# Builds the program with its stand-ins and the tests, runs the tests under Mono and Xvfb, and
# closes with "N passed, N failed"; exits non-zero when a test fails.
set -u
cd "$(dirname "$0")"
dotnet build -c Release DigiPresenterPro.Tests.vbproj -nologo -v q || exit 1
cd bin/Release/net48 || exit 1
rm -f results.xml
MONO_IOMAP=all timeout 1800 xvfb-run -a -s "-screen 0 1280x800x24" \
    mono xunit.console.exe DigiPresenterPro.Tests.dll -noappdomain -parallel none -noshadow -xml results.xml "$@"
rc=$?
total() { grep -o " $1=\"[0-9]*\"" results.xml 2>/dev/null | head -1 | grep -o '[0-9]*' || echo 0; }
passed=$(total passed)
failed=$(( $(total failed) + $(total errors) ))
echo "$passed passed, $failed failed"
[ "$rc" -eq 0 ] && [ "$failed" -eq 0 ] && [ "$passed" -gt 0 ]
