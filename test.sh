#!/usr/bin/env bash
# Builds every project of tools.sln and runs every test, as CI does: installs the Debian packages that
# it needs when they are missing, starts on 127.0.0.1 what the tests need, runs the tests under Xvfb
# with MONO_IOMAP=all, and stops what it started.
set -eu
cd "$(dirname "$0")"
missing=()
for package in mono-complete xvfb xauth snmpd openssh-server; do
    dpkg -s "$package" > /dev/null 2>&1 || missing+=("$package")
done
if [ ${#missing[@]} -gt 0 ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}" > /dev/null
fi
export MONO_IOMAP=all
dotnet build tools.sln
bash 002_Devicetester/tests/services.sh start
trap 'bash 002_Devicetester/tests/services.sh stop' EXIT
# -noreset: the test hosts run side by side, and a reset when one of them leaves the display refuses
# another that connects at that moment.
xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" dotnet test tools.sln --no-build
