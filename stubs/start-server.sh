#!/usr/bin/env bash
# Starts the Server from its build, Server/bin/Debug, with the stand-in for the IR receiver
# on com4: there com4 is a link to /dev/ptmx, a pseudo-terminal, and libcom4.so (stubs/com4.c)
# answers its modem-line calls. Runs under Xvfb when no display is set.
set -e
cd "$(dirname "$0")/../Server/bin/Debug"
ln -sf /dev/ptmx com4
export LD_PRELOAD="$PWD/libcom4.so"
if [ -n "${DISPLAY:-}" ]; then exec mono Server.exe; else exec xvfb-run -a mono Server.exe; fi
