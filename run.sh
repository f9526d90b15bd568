#!/bin/sh
# Start command: builds the mod and the game stand-in, assembles build/install (the game's data from
# stubs/gamedata, the mod's scripts folder and its DLLs) and runs the host, which reads input lines
# from standard input (see README).
set -e
cd "$(dirname "$0")"
dotnet build -nologo -v q 002_IVMBReplay/src/IVMBReplay.vbproj -o build/mod >&2
dotnet build -nologo -v q stubs/Host/GameHost.csproj >&2
rm -rf build/install
mkdir -p build/install/scripts
cp -r stubs/gamedata/. build/install/
if [ -d 002_IVMBReplay/scripts ]; then cp -r 002_IVMBReplay/scripts/. build/install/scripts/; fi
cp build/mod/IVMBReplay.net.dll build/mod/MemBiter.dll build/install/scripts/
MONO_IOMAP=all exec mono stubs/Host/bin/Debug/net48/GameHost.exe build/install
