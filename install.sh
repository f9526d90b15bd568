#!/bin/sh
# Builds the mod and the game stand-in and assembles build/install: the game's data from
# stubs/gamedata, the mod's scripts folder and its DLLs in build/install/scripts.
set -e
cd "$(dirname "$0")"
dotnet build -nologo -v q IVMBReplay/src/IVMBReplay.vbproj -o build/mod >&2
dotnet build -nologo -v q stubs/Host/GameHost.csproj >&2
rm -rf build/install
mkdir -p build/install/scripts
cp -r stubs/gamedata/. build/install/
cp -r IVMBReplay/scripts/. build/install/scripts/
cp build/mod/IVMBReplay.net.dll build/mod/MemBiter.dll build/install/scripts/
