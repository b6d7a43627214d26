#!/bin/bash
# Starts RoaUpdate with its stand-ins from stubs/: the update server on 127.0.0.1:${PORT:-8790},
# reached through http_proxy, and the browser engine mono-webkit. Under Xvfb when there is no display.
set -e
cd "$(dirname "$0")"
for project in src stubs/MonoWebKit stubs/UpdateServer stubs/RoaAutoWink; do
    dotnet build -v q -nologo "$project" >/dev/null
done
port=${PORT:-8790}
mono stubs/UpdateServer/bin/Debug/net48/UpdateServer.exe "$port" stubs/UpdateServer/www &
trap "kill $!" EXIT
run="mono src/bin/Debug/net48/RoaUpWindowsApplication1.exe"
[ -n "${DISPLAY:-}" ] || run="xvfb-run -a $run"
MONO_IOMAP=all MONO_BROWSER_ENGINE=webkit MONO_PATH="$PWD/stubs/MonoWebKit/bin/Debug/net48" \
    http_proxy="http://127.0.0.1:$port" $run "$@"
