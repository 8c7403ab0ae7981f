#!/usr/bin/env bash
# Installs what is missing (Debian packages), builds every project into bin/ and runs the tests under Mono.
set -euo pipefail
cd "$(dirname "$0")"
need=""
for p in mono-complete xvfb xauth openbox procps cups cups-pdf; do dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"; done
if [ -n "$need" ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $need
fi
# A CUPS printer (cups-pdf's PDF queue) for the printer list and printing; kept when already there.
pgrep -x cupsd >/dev/null || cupsd
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -E -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd
dotnet build cView.slnx
runner=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472)
MONO_IOMAP=all xvfb-run -a mono "$runner/xunit.console.exe" tests/bin/cView.Tests.dll
