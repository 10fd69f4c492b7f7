#!/bin/sh
# Builds the program, the stand-ins and the tests, then runs the tests under Mono in Xvfb.
set -e
cd "$(dirname "$0")"
dotnet build stubs/RSSClient/RSSClient.vbproj
dotnet build tests/SDRPlay2RSS.Tests.vbproj
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export PATH="$PWD/stubs:$PATH" MONO_IOMAP=all
# The stand-in receiver logs each call on stderr; it goes to tests/mir_sdr.log.
xvfb-run -a mono "$runner" tests/bin/Debug/net48/SDRPlay2RSS.Tests.dll -parallel none -noshadow 2>tests/mir_sdr.log | tee tests/results.txt
# The closing line in the form CI reads: N passed, N failed, N skipped.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' tests/results.txt |
  { read total errors failed skipped; echo "$((total - failed - skipped)) passed, $((failed + errors)) failed, $skipped skipped"; [ "$((failed + errors))" -eq 0 ] && [ "$total" -gt 0 ]; }
