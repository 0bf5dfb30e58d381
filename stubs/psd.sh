#!/bin/bash
# Runs the program against the PSD device's stand-in (PsdDevice.vb) behind a pty made by socat,
# with the modem-line shim (modemshim.c) preloaded. Builds both first if needed; with no
# arguments it only builds them.
# Usage: stubs/psd.sh [FW_FILE PS_FILE [OUTDIR]]   (OUTDIR, default ., gets fw.hex and ps.hex)
set -e
STUBS=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$STUBS/bin"
[ -f "$STUBS/bin/modemshim.so" ] || gcc -shared -fPIC -o "$STUBS/bin/modemshim.so" "$STUBS/modemshim.c" -ldl
[ -f "$STUBS/bin/Debug/net48/PsdDevice.exe" ] || dotnet build "$STUBS" -v q -nologo
[ $# -ge 2 ] || exit 0
PORT=$(mktemp -u /tmp/psd.XXXXXX)
socat pty,link="$PORT",raw,echo=0 EXEC:"mono $STUBS/bin/Debug/net48/PsdDevice.exe $(cd "${3:-.}" && pwd)" &
trap "kill $!" EXIT
while [ ! -e "$PORT" ]; do sleep 0.1; done
LD_PRELOAD="$STUBS/bin/modemshim.so" mono "$STUBS/../src/bin/Debug/net48/ConsoleApplication1.exe" "$PORT" "$1" "$2"
