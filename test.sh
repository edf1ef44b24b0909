#!/usr/bin/env bash
# Installs what a new machine lacks, builds everything, starts the services with a fresh company
# database and runs all tests under Mono and Xvfb; closes with "N passed, N failed".
set -e
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v pg_ctlcluster >/dev/null || ! command -v locale-gen >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb xauth postgresql locales >/dev/null
fi
locale -a | grep -qi '^pl_PL.utf8' || { sed -i 's/^# *pl_PL.UTF-8/pl_PL.UTF-8/' /etc/locale.gen; locale-gen >/dev/null; }
dotnet build JKImportKiP3.slnx -v q -nologo
bash stubs/services.sh --fresh
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
export LANG=pl_PL.UTF-8 MONO_IOMAP=all HOME=$(mktemp -d)
set +e
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" tests/bin/Debug/net48/JKImportKiP3.Tests.dll -noshadow | tee "$HOME/xunit.out"
rc=${PIPESTATUS[0]}
read -r t e f s < <(sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/p' "$HOME/xunit.out" | tail -1)
[ -n "$t" ] || { echo "0 passed, 1 failed"; exit 1; }  # the run ended before its summary
echo "$((t - f - s)) passed, $((f + e)) failed"
exit $rc
