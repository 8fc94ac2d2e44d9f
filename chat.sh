#!/bin/bash
# Starts the chat program on the stand-ins (stubs/): builds it, lays the stand-ins beside it and
# makes the null-modem cable, COM1 and COM2 in $SCOMM_PORTS, when there is none. A second start
# uses the same cable, so two windows can chat over COM1 and COM2.
set -e
cd "$(dirname "$0")"
export SCOMM_PORTS=${SCOMM_PORTS:-/tmp/scomm-ports}
out=WindowsApplication1/bin/Debug/net48
dotnet build -v q -nologo WindowsApplication1 >/dev/null
stubs/lay.sh $out
[ -n "$DISPLAY" ] || xvfb="xvfb-run -a"
exec $xvfb mono $out/WindowsApplication1.exe
