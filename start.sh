#!/usr/bin/env bash
# Starts the program the way its users run it: `mono QuaroNia.exe` with a meet folder as the working
# folder. The folder is a scratch copy of the sample meet (stubs/meet) with the settings files that
# ship with the program, so a run leaves the repository clean. Needs a display: under Xvfb, run it
# as `xvfb-run -a ./start.sh`.
set -euo pipefail
repo=$(cd "$(dirname "$0")" && pwd)
program="$repo/src/bin/Debug/net48"
dotnet build "$repo/src/QuaroNia.vbproj" -nologo -v q

meet=$(mktemp -d /tmp/quaronia-meet.XXXXXX)
cp -r "$repo/stubs/meet/." "$meet/"
cp "$program/dataxchange.fenmeno" "$program/dataxchange.remote" "$meet/"

# Registers the provider stand-in (stubs/VfpOleDb) as installing the real provider does: its type
# library key under HKEY_CLASSES_ROOT, which Mono keeps as a folder of its machine registry.
mkdir -p "/etc/mono/registry/ClassesRoot/typelib/{50baeeca-ed25-11d2-b97b-000000000000}"

echo "Meet folder: $meet"
cd "$meet"
exec mono "$program/QuaroNia.exe"
