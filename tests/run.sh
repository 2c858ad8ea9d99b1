#!/usr/bin/env bash
# Builds everything and runs the xunit tests under Mono (under Xvfb when there is no display).
# The last line it prints is "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
dotnet build QuareTor.slnx -nologo -v q || exit 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :97 -screen 0 1280x1024x24 >/dev/null 2>&1 &
  xvfb=$!
  export DISPLAY=:97
  sleep 1
fi
export MONO_IOMAP=all
# as start.sh: Windows 7's version report (uname says 6.1) and Media Center's windir
so=stubs/WindowsVersion/bin/uname61.so
[ -f "$so" ] || { mkdir -p "${so%/*}" && gcc -shared -fPIC -o "$so" stubs/WindowsVersion/uname61.c -ldl; } || exit 1
export LD_PRELOAD="$PWD/$so" windir="$PWD/stubs/loadmxf/bin/windir"
out=$(mktemp)
# a home of their own keeps the tests' settings (Mono's registry) apart from the user's
HOME=$(mktemp -d) mono "$runner" tests/QuareTor.Tests/bin/Debug/net48/QuareTor.Tests.dll -noshadow -parallel none 2>&1 | tee "$out"
[ -n "${xvfb:-}" ] && kill "$xvfb"
total=$(grep -o 'Total: [0-9]*' "$out" | tail -1 | grep -o '[0-9]*')
failed=$(grep -o 'Failed: [0-9]*' "$out" | tail -1 | grep -o '[0-9]*')
errors=$(grep -o 'Errors: [0-9]*' "$out" | tail -1 | grep -o '[0-9]*')
skipped=$(grep -o 'Skipped: [0-9]*' "$out" | tail -1 | grep -o '[0-9]*')
rm -f "$out"
total=${total:-0}; failed=$(( ${failed:-1} + ${errors:-0} )); skipped=${skipped:-0}
echo "$(( total - failed - skipped )) passed, $failed failed"
[ "$total" -gt 0 ] && [ "$failed" -eq 0 ]
