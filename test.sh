#!/bin/bash
# Installs what the build and tests need, builds both programs and runs their tests under Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD

if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v gcc >/dev/null \
   || ! /usr/bin/python3 -c 'import paramiko' 2>/dev/null || ! command -v xterm >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb xdotool imagemagick gcc \
        python3-paramiko iproute2 iputils-ping openssh-client xterm
fi

export MONO_IOMAP=all
XUNIT="$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"

for part in 001_JaldaLia 002_VALTANORParameterTool; do
    [ -d "$part/tests" ] || continue
    dotnet build "$part/tests" -nologo -v q
done
stubs/statemachines/build 002_VALTANORParameterTool/tests/bin/Debug/net48

if [ -z "${DISPLAY:-}" ]; then
    export DISPLAY=:87
    Xvfb "$DISPLAY" -screen 0 1280x800x24 >/dev/null 2>&1 &
    XVFB_PID=$!
    trap 'kill $XVFB_PID' EXIT
    sleep 1
fi

status=0
for part in 001_JaldaLia 002_VALTANORParameterTool; do
    [ -d "$part/tests" ] || continue
    dll=$(ls "$part"/tests/bin/Debug/net48/*.Tests.dll)
    mono "$XUNIT" "$dll" -parallel none -noshadow || status=1
done
exit $status
