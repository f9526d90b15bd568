#!/bin/bash
# Builds everything (IVMBReplay.slnx) and runs every test assembly that exists under mono.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build IVMBReplay.slnx -nologo -v q
sh install.sh
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
status=0
for dll in 001_MemBiter/tests/bin/Debug/net48/MemBiter.Tests.dll \
           002_IVMBReplay/tests/bin/Debug/net48/IVMBReplay.Tests.dll; do
    [ -f "$dll" ] || continue
    mono "$runner" "$dll" -noappdomain -parallel none || status=1
done
exit $status
