#!/bin/bash
# Lays the stand-ins beside the program in folder $1, and makes the null-modem cable, COM1 and
# COM2 in the ports folder that SCOMM_PORTS names, when there is none.
set -e
here=$(dirname "$0")
dotnet build -v q -nologo "$here/System.Management" -o "$1" >/dev/null
gcc -shared -fPIC -O2 -o "$1/libkernel32.so" "$here/kernel32/kernel32.c"
cp "$here/kernel32/SCommLib.dll.config" "$1/"
mkdir -p "$SCOMM_PORTS"
if [ ! -e "$SCOMM_PORTS/COM1" ] || [ ! -e "$SCOMM_PORTS/COM2" ]; then
	setsid socat pty,link="$SCOMM_PORTS/COM1",raw,echo=0 pty,link="$SCOMM_PORTS/COM2",raw,echo=0 </dev/null >/dev/null 2>&1 &
	for i in $(seq 50); do [ -e "$SCOMM_PORTS/COM2" ] && break; sleep 0.1; done
fi
