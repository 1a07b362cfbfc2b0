#!/usr/bin/env bash
# Stand-in for the PG5 programming tool starting NG-ModLink as its add-on: it writes the
# PG5Global.ini that names the folder the program starts in as AppsDir (below the folder that
# the variable Public names), copies the sample project once, and starts the program from that
# folder with PG5=21266 and the project's settings file, given as a Windows path.
# Usage: stubs/pg5/pg5.sh [project folder]   (default: the sample project Projects/Plant)
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd -P)"
bin="$(cd "$here/../../src/bin/Debug" && pwd -P)"
export Public="$here/Public"
mkdir -p "$Public/SBC/PG5_21/LocalDir" "$Public/Projects"
printf '[Global]\nAppsDir=%s\n' "$bin" > "$Public/SBC/PG5_21/LocalDir/PG5Global.ini"
project="${1:-}"
if [ -z "$project" ]; then
    project="$Public/Projects/Plant"
    [ -d "$project" ] || cp -r "$here/Projects/Plant" "$Public/Projects/"
fi
project="$(cd "$project" && pwd -P)"
cd "$bin"
MONO_IOMAP=all exec mono NGModLink.exe PG5=21266 "$(printf '%s' "$project/$(basename "$project").ngls" | tr '/' '\\')"
