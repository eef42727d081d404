#!/bin/bash
# Builds every part, lays the device tree out under out/ and runs the tests.
#   ./build.sh          build, lay out, test
#   ./build.sh layout   build and lay out only
# BUILD_DIR (default build/) and OUT (default out/) move the build and the tree elsewhere;
# PROJECTS (paths of project files) builds only those, TESTS (test project files) runs only those.
set -eo pipefail
here=$(cd "$(dirname "$0")" && pwd)
export BUILD_DIR=${BUILD_DIR:-$here/build}
OUT=${OUT:-$here/out}
mkdir -p "$BUILD_DIR/wince"

# The device stand-in (stubs/wince).
gcc -shared -fPIC -O2 -Wall -Wno-array-parameter -o "$BUILD_DIR/wince/libwince.so" "$here/stubs/wince/wince.c" -ldl
mcs -nologo -r:System.Windows.Forms -out:"$BUILD_DIR/wince/loader.exe" "$here/stubs/wince/loader.cs"
sed "s|@LIB@|$BUILD_DIR/wince/libwince.so|" "$here/stubs/wince/wince.config" > "$BUILD_DIR/wince/wince.config"

if [ -n "$PROJECTS" ]; then
	for p in $PROJECTS; do dotnet build "$here/$p" -nologo -v q -clp:ErrorsOnly; done
else
	dotnet build "$here/SimpleOS.slnx" -nologo -v q -clp:ErrorsOnly
fi

# The device tree: the base tree from the repo, then the programs where PLAN.md puts them.
B=$BUILD_DIR/bin
rm -rf "$OUT"
mkdir -p "$OUT/bin" "$OUT/ce/Windows" "$OUT/ce/Temp"
cp -r "$here/SimpleOS.Install/tree/." "$OUT/"
touch "$OUT/ce/Windows/MSCOREE2_0.dll"
put() { # put FILE DEST
	if [ -f "$1" ]; then cp "$1" "$2"; else echo "layout: not built: $1" >&2; fi
}
put "$B/SimpleOS/SimpleOS.exe" "$OUT/"
put "$B/BIOS/bios.vga" "$OUT/bin/"
put "$B/IPKZ/ipkz.exe" "$OUT/bin/"
put "$B/Kernel/kernel.exe" "$OUT/bin/"
put "$B/Shutdown/shutdown.exe" "$OUT/bin/"
put "$B/Reboot/reboot.exe" "$OUT/bin/"
put "$B/Settings/Settings.sos" "$OUT/bin/"
for p in MenuSync SimpleZip.Install ImageViewer.Install SimpleMail.Install SimpleOS.Install WiFi.Install; do
	for f in "$B/$p"/*.ipkg; do put "$f" "$OUT/bin/"; done
done
for p in MessagingCE OpenNETCF OpenNETCF.Net ZipForge; do
	for f in "$B/$p"/*.dll; do put "$f" "$OUT/bin/"; done
done
for f in SimpleOS.exe bin/Settings.sos bin/OpenNETCF.dll; do cp "$BUILD_DIR/wince/wince.config" "$OUT/$f.config"; done

# First start of the device: the installers put their packages in place, the scanner lists the plugins.
for f in SimpleOS.ipkg MenuSync.ipkg SimpleZip.ipkg ImageViewer.ipkg SimpleMail.ipkg WiFi.ipkg; do
	[ -f "$OUT/bin/$f" ] && TREE=$OUT "$here/run.sh" "bin/$f" </dev/null
done
TREE=$OUT "$here/run.sh" bin/bios.vga </dev/null
echo "layout: $OUT"
[ "${1:-all}" = layout ] && exit 0

# The tests: each test project runs against its own copy of the tree, under a folder whose name holds a dot.
status=0
results=()
for proj in ${TESTS:-"$here"/tests/*/*.csproj "$here"/tests/*/*.vbproj}; do
	name=$(basename "${proj%.*}")
	dotnet build "$proj" -nologo -v q -clp:ErrorsOnly
	runner=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net4*/ | tail -1)
	export SIMPLEOS_TREE=$BUILD_DIR/test.tree/$name
	rm -rf "$SIMPLEOS_TREE"; mkdir -p "$(dirname "$SIMPLEOS_TREE")"; cp -r "$OUT" "$SIMPLEOS_TREE"
	TREE=$SIMPLEOS_TREE "$here/run.sh" --runner "$runner/xunit.console.exe" "$B/$name/$name.dll" -parallel none -noshadow -xml "$BUILD_DIR/$name.xml" || status=1
	results+=("$BUILD_DIR/$name.xml")
done
python3 - "${results[@]}" <<'PY' || true
import sys, xml.etree.ElementTree as E
p = f = s = 0
for x in sys.argv[1:]:
    try:
        for a in E.parse(x).getroot().iter('assembly'):
            p += int(a.get('passed')); f += int(a.get('failed')) + int(a.get('errors', 0)); s += int(a.get('skipped'))
    except Exception: f += 1
print(f"{p} passed, {f} failed, {s} skipped")
PY
exit $status
