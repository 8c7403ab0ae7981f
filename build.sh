#!/usr/bin/env bash
# Installs what is missing (Debian packages), builds every project into bin/ and runs the tests under Mono.
set -euo pipefail
cd "$(dirname "$0")"
need=""
for p in mono-complete xvfb xauth cups cups-pdf; do dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"; done
if [ -n "$need" ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $need
fi
dotnet build cView.slnx
runner=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472)
MONO_IOMAP=all xvfb-run -a mono "$runner/xunit.console.exe" tests/bin/cView.Tests.dll
