#!/usr/bin/env bash
# Installs what a new machine lacks (Mono with WinForms, Xvfb, gcc), builds the library, the
# user32 stand-in, the example and the tests, and runs the tests under Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v gcc >/dev/null \
        || [ ! -e /usr/lib/mono/4.5/Facades/netstandard.dll ] || [ ! -d /usr/lib/mono/gac/System.Windows.Forms ]; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel libmono-system-windows-forms4.0-cil xvfb gcc
fi
dotnet build example --disable-build-servers
xvfb-run -a dotnet test tests --disable-build-servers
