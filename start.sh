#!/usr/bin/env bash
# Starts QuareTor Interactive under Mono, building it first when needed, with what it needs here:
# the program's data folder (the installer's job on Windows), the hosts line for the Internet
# check, MONO_IOMAP for the code's "\" paths, and Xvfb when there is no display.
set -u
cd "$(dirname "$0")"
exe=QuareTorInteractive/src/bin/Debug/net48/QuareTorInteractive.exe
[ -f "$exe" ] || dotnet build QuareTor.slnx -nologo -v q || exit 1

# Application.CommonAppDataPath under Mono, with the version cut to Major.MajorRevision
mkdir -p "/usr/share/QuareTor/QuareTor Interactive/1.0"
grep -q "sync.tvlistings.example" /etc/hosts || echo "127.0.0.1 sync.tvlistings.example" >> /etc/hosts

# the QuareTor server stand-in on 127.0.0.1:8080 (data in ~/.local/share/QuareTorServer), unless running
server=stubs/QuareTorServer/bin/Debug/net48/QuareTorServer.exe
[ -f "$server" ] || dotnet build QuareTor.slnx -nologo -v q || exit 1
(exec 3<>/dev/tcp/127.0.0.1/8080) 2>/dev/null || { setsid mono "$server" </dev/null >/dev/null 2>&1 & sleep 1; }

# Windows 7's version report (uname says 6.1), Media Center's windir (ehome\loadmxf.exe) and store
so=stubs/WindowsVersion/bin/uname61.so
[ -f "$so" ] || { mkdir -p "${so%/*}" && gcc -shared -fPIC -o "$so" stubs/WindowsVersion/uname61.c -ldl; } || exit 1
export LD_PRELOAD="$PWD/$so" windir="$PWD/stubs/loadmxf/bin/windir"
export MEDIACENTER_STORE="${MEDIACENTER_STORE:-$PWD/stubs/MediaCenter/bin/store.xml}"

export MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
  export DISPLAY=:99
  sleep 1
fi
exec mono "$exe" "$@"
