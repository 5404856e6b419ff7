#!/usr/bin/env bash
# Starts the program the way its users run it: `mono QuaroNia.exe` with a meet folder as the working
# folder, against the results-server stand-in (stubs/server) on 127.0.0.1. The meet folder is a
# scratch copy of the sample meet (stubs/meet) with the settings files that ship with the program,
# so a run leaves the repository clean; name a folder (./start.sh FOLDER) to start again on the one
# an earlier run made. Needs a display: under Xvfb, run it as `xvfb-run -a ./start.sh`.
set -euo pipefail
repo=$(cd "$(dirname "$0")" && pwd)
program="$repo/src/bin/Debug/net48"
server="$repo/stubs/server/bin/Debug/net48"
port=${PORT:-8765}
dotnet build "$repo/src/QuaroNia.vbproj" -nologo -v q -clp:ErrorsOnly
dotnet build "$repo/stubs/server/ResultsServer.vbproj" -nologo -v q -clp:ErrorsOnly

scratch=${1:-$(mktemp -d /tmp/quaronia.XXXXXX)}
meet="$scratch/meet"
setting() { sed -i "s#<$1 */>\|<$1>[^<]*</$1>#<$1>$2</$1>#" "$meet/dataxchange.fenmeno"; }
if [ ! -e "$meet/dataxchange.fenmeno" ]; then
  mkdir -p "$meet"
  cp -r "$repo/stubs/meet/." "$meet/"
  cp -r "$repo/stubs/server/state" "$scratch/server-state"
  cp "$program/dataxchange.fenmeno" "$program/dataxchange.remote" "$meet/"
  # The stand-in's account (stubs/server/accounts.xml).
  setting GUID 3f2a9c1e-7b4d-4e8a-9c61-0d5e2b8f4a17
  setting USERNAME 4711_timing
  setting PASSWORD pool-2026
fi
# Every save writes SERVER back to the official server's name, so the stand-in is named afresh.
setting SERVER "Alternative myResults Server"
setting SERVER_ALTADDRESS "http://127.0.0.1:$port/exchange/"

# Registers the provider stand-in (stubs/VfpOleDb) as installing the real provider does: its type
# library key under HKEY_CLASSES_ROOT, which Mono keeps as a folder of its machine registry.
mkdir -p "/etc/mono/registry/ClassesRoot/typelib/{50baeeca-ed25-11d2-b97b-000000000000}"

mono "$server/ResultsServer.exe" "$port" "$scratch/server-state" &
trap 'kill $!' EXIT
echo "Meet folder: $meet"
cd "$meet"
mono "$program/QuaroNia.exe"
