#!/bin/sh
# Quick check of the CAD host stand-in (no plug-ins needed): opens sample.dwg, changes it with the
# host's own commands (commands.txt), saves it, then opens the saved drawing and saves it again;
# the two files must be the same. Run from anywhere after `dotnet build stubs/AutoCADHost/AutoCADHost.vbproj`.
set -e
here=$(cd "$(dirname "$0")" && pwd)
root=$(cd "$here/../../.." && pwd)
out="$root/obj/quickcheck"
mkdir -p "$out"
rm -f "$out/edited.dwg" "$out/reopened.dwg"
host="mono $root/bin/AutoCADHost.exe"
if [ -z "$DISPLAY" ]; then host="xvfb-run -a $host"; fi
cd "$here"
MONO_IOMAP=all $host sample.dwg < commands.txt
printf 'SAVEAS\n%s\nQUIT\n' "$out/reopened.dwg" | MONO_IOMAP=all $host "$out/edited.dwg" > /dev/null
grep -c '<Object ' "$out/edited.dwg" | sed 's/^/objects saved: /'
cmp "$out/edited.dwg" "$out/reopened.dwg" && echo "quick check: reopened drawing is the same"
