#!/usr/bin/env bash
# Builds and starts AudioGuru under Mono, on $DISPLAY or, without one, on a virtual Xvfb display.
set -eu
cd "$(dirname "$0")"
dotnet build src/AudioGuru.vbproj -nologo -v q >/dev/null
export LC_ALL=en_US.ISO-8859-1
if [[ -n ${DISPLAY:-} ]]; then exec mono src/bin/Debug/net48/AudioGuru.exe "$@"; fi
exec xvfb-run -a -s "-screen 0 1024x768x24" mono src/bin/Debug/net48/AudioGuru.exe "$@"
