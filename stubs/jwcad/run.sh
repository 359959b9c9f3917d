#!/usr/bin/env bash
# Stand-in for Jw_cad's side of an external transform (Jw_cad is not on these machines).
# Usage: stubs/jwcad/run.sh SAMPLE JOB [name=value ...]
# Copies SAMPLE into a fresh folder as JWC_TEMP.TXT, runs the built program there with JOB and
# the settings, as Jw_cad's BAT would, and prints the file it leaves (what Jw_cad would draw).
set -euo pipefail
top=$(cd "$(dirname "$0")/../.." && pwd)
exe="$top/src/bin/Debug/net48/WindowsAppJwwPlanCHK.exe"
[ -f "$exe" ] || dotnet build "$top/src/WindowsAppJwwPlanCHK.vbproj" -v q >&2
sample=$(cd "$(dirname "$1")" && pwd)/$(basename "$1")
shift
dir=$(mktemp -d)
cp "$sample" "$dir/JWC_TEMP.TXT"
cd "$dir"
if [ -n "${DISPLAY:-}" ]; then
  mono "$exe" "$@"
else
  xvfb-run -a mono "$exe" "$@"
fi
iconv -f CP932 -t UTF-8 JWC_TEMP.TXT
