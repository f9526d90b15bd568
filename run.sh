#!/bin/sh
# Start command: builds and assembles build/install (install.sh) and runs the host, which reads
# input lines from standard input (see README).
set -e
cd "$(dirname "$0")"
sh install.sh
MONO_IOMAP=all exec mono stubs/Host/bin/Debug/net48/GameHost.exe build/install
