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
    dotnet build "$part/tests" -nologo -v q
done
stubs/statemachines/build 002_VALTANORParameterTool/tests/bin/Debug/net48

if [ -z "${DISPLAY:-}" ]; then
    export DISPLAY=:87
    Xvfb "$DISPLAY" -screen 0 1280x800x24 -noreset >/dev/null 2>&1 &
    XVFB_PID=$!
    trap 'kill $XVFB_PID' EXIT
    sleep 1
fi

status=0
# 002's tests, and 001's inside the stand-in LAN (stubs/lan) as its unprivileged user.
mono "$XUNIT" 002_VALTANORParameterTool/tests/bin/Debug/net48/VALTANORParameterTool.Tests.dll -parallel none -noshadow || status=1

JL_BIN=001_JaldaLia/tests/bin/Debug/net48
cp -rT "$(dirname "$XUNIT")" "$JL_BIN/xunit-runner"
chmod -R a+rwX 001_JaldaLia/tests/bin
trap 'stubs/lan down; [ -z "${XVFB_PID:-}" ] || kill $XVFB_PID' EXIT
stubs/lan up
(cd "$JL_BIN" && "$ROOT/stubs/lan" run mono xunit-runner/xunit.console.exe JaldaLia.Tests.dll -parallel none -noshadow) || status=1
exit $status
