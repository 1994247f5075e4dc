#!/usr/bin/env bash
# Test command: builds every project and runs the tests under Mono and Xvfb with the Polish culture,
# with a new HOME on every run, so that no per-user Mono state (file dialog, registry) carries over.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build ImportVATXL.slnx -nologo -v q
RUNNER="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
HOME="$(mktemp -d)" LANG=pl_PL.UTF-8 xvfb-run -a mono "$RUNNER" tests/bin/Debug/net48/Testy.dll -parallel none | tee /tmp/ImportVATXL_testy.log
awk -F'[:,] *' '/Total: /{print $2-$4-$6-$8 " passed, " $4+$6 " failed, " $8 " skipped"}' /tmp/ImportVATXL_testy.log
