#!/bin/bash
# Builds everything (IVMBReplay.slnx), assembles build/install and runs the tests under mono:
# MemBiter's in one process, the mod's one test class per process, since the mod keeps its state
# in shared modules for the life of the process, as it does in the game.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build IVMBReplay.slnx -nologo -v q
sh install.sh
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
log=$(mktemp)
status=0
mono "$runner" MemBiter/tests/bin/Debug/net48/MemBiter.Tests.dll -noappdomain -parallel none | tee -a "$log" || status=1
for class in $(grep -l "<Fact" IVMBReplay/tests/*.vb | xargs sed -n 's/^Public Class \([A-Za-z0-9_]*\).*/\1/p'); do
    mono "$runner" IVMBReplay/tests/bin/Debug/net48/IVMBReplay.Tests.dll -noappdomain -parallel none \
        -class "IVMB_Replay.Tests.$class" | tee -a "$log" || status=1
done
awk '/Total: /{gsub(",","");for(i=1;i<=NF;i++){if($i=="Total:")t+=$(i+1);if($i=="Errors:")e+=$(i+1);if($i=="Failed:")f+=$(i+1)}}
     END{print t-e-f " passed, " e+f " failed"}' "$log"
rm -f "$log"
exit $status
