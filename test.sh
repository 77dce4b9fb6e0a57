#!/usr/bin/env bash
# Installs what a new Debian machine lacks (Mono, Xvfb), then builds every project and runs the tests.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v xauth >/dev/null; then
    SUDO=$(command -v sudo || true)
    $SUDO apt-get update
    DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y mono-complete xvfb xauth
fi
export MONO_IOMAP=all
dotnet build OfficeLink.sln
xvfb-run -a dotnet test OfficeLink.sln --no-build -m:1
