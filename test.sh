#!/bin/bash
# Builds both parts, the stand-ins and the example, then runs the tests under Xvfb.
# Ends with a line "N passed, N failed".
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build 001_CratesandBarrels/src/CratesandBarrels.vbproj -nologo -v q
dotnet build 002_MFCore/examples/MFCoreExample.vbproj -nologo -v q
rm -rf tests/TestResults
set +e
xvfb-run -a -s "-screen 0 1024x768x24" dotnet test tests/Tests.vbproj -nologo \
    --logger "trx;LogFileName=results.trx" --results-directory tests/TestResults
rc=$?
set -e
trx=tests/TestResults/results.trx
if [ ! -f "$trx" ]; then echo "0 passed, 1 failed"; exit 1; fi
passed=$(grep -o '<Counters [^>]*' "$trx" | grep -o ' passed="[0-9]*"' | grep -o '[0-9]*')
failed=$(grep -o '<Counters [^>]*' "$trx" | grep -o ' failed="[0-9]*"' | grep -o '[0-9]*')
echo "${passed:-0} passed, ${failed:-0} failed"
exit $rc
