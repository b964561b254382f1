#!/usr/bin/env bash
# Builds and starts AudioGuru under Mono, on $DISPLAY or, without one, on a virtual Xvfb display.
# It first starts the stand-in update server (stubs/update-server) on 127.0.0.1 and points the
# UpdateURL setting of the built AudioGuru.exe.config at it.
set -eu
cd "$(dirname "$0")"
dotnet build src/AudioGuru.vbproj -nologo -v q >/dev/null
port=${UPDATE_PORT:-8731}
python3 -m http.server --bind 127.0.0.1 --directory stubs/update-server "$port" >/dev/null 2>&1 &
server=$!
trap 'kill $server 2>/dev/null' EXIT
sed -i "s#<value>http://[^<]*ag_en.info</value>#<value>http://127.0.0.1:$port/ag_en.info</value>#" src/bin/Debug/net48/AudioGuru.exe.config
export LC_ALL=en_US.ISO-8859-1
if [[ -n ${DISPLAY:-} ]]; then mono src/bin/Debug/net48/AudioGuru.exe "$@"
else xvfb-run -a -s "-screen 0 1024x768x24" mono src/bin/Debug/net48/AudioGuru.exe "$@"; fi
