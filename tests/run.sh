#!/usr/bin/env bash
# Builds the program and its tests, then runs the tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build PLCAP.Tests.vbproj -nologo -v q -c Debug -clp:ErrorsOnly
out=bin/Debug/net48
# The pty shim that lets Mono's SerialPort open the stand-in devices' ptys (stubs/SerialLine).
gcc -shared -fPIC -o "$out/ptyshim.so" ../stubs/SerialLine/ptyshim.c -ldl
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48)/xunit.console.exe
log=$(mktemp)
set +e
xvfb-run -a env LD_PRELOAD="$PWD/$out/ptyshim.so" mono "$runner" "$out/PLCAP.Tests.dll" -noshadow -parallel none "$@" 2>&1 | tee "$log"
rc=${PIPESTATUS[0]}
set -e
# The plain closing line: N passed, N failed.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$log" | tail -1 |
  awk '{ printf "%d passed, %d failed, %d skipped\n", $1-$2-$3-$4, $2+$3, $4 }'
rm -f "$log"
exit "$rc"
