#!/usr/bin/env bash
# Builds every part (WelroVo.sln) and runs every test project under tests/ with xunit's net48
# console runner under Mono. Exits non-zero when the build or any test fails.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build WelroVo.sln -nologo -v q || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# Windows Forms tests need a display: without one, each runner gets its own Xvfb.
wrap=""; [ -z "${DISPLAY:-}" ] && command -v xvfb-run >/dev/null && wrap="xvfb-run -a"
status=0
for proj in tests/*/*.*proj; do
  name=$(basename "${proj%.*}")
  dll="$(dirname "$proj")/bin/Debug/net48/$name.dll"
  echo "== $name"
  $wrap mono "$runner" "$dll" -noshadow -parallel none "$@" || status=1
done
exit $status
