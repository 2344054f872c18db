#!/usr/bin/env bash
# Builds the device stand-in, both parts, the stubs and the tests, then runs every test under
# Mono on a virtual display.
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p stubs/device/bin
gcc -shared -fPIC -O2 -Wall -o stubs/device/bin/libdevice.so stubs/device/*.c
dotnet build tests/Tests.vbproj -nologo -v q
cd tests/bin/Debug/net48
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
status=0
# A time zone ahead of UTC, so the tests see local times move by TimeOffset.
TZ=Pacific/Auckland LANG=en_US.UTF-8 timeout 900 xvfb-run -a mono "$runner" Tests.dll -noshadow | tee ../../../obj/tests.log || status=$?
grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*' ../../../obj/tests.log |
    awk -F'[:,] *' '{print $2 - $4 - $6 " passed, " $4 + $6 " failed"}'
exit $status
