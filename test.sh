#!/usr/bin/env bash
# Installs what is missing (Mono, Xvfb), builds every part and its stand-ins, and runs all tests
# under a virtual display.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v xauth >/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb xauth >/dev/null
fi
xvfb-run -a dotnet test PCR.sln
