#!/bin/bash
# Starts a program of the device tree under Xvfb (a 480x640 screen) with the device stand-in:
#   ./run.sh bin/kernel.exe Settings.About      (paths are relative to the tree, out/ by default)
# TREE names another tree; --runner R runs R (a test runner) in the same setting.
here=$(cd "$(dirname "$0")" && pwd)
BUILD_DIR=${BUILD_DIR:-$here/build}
tree=${TREE:-$here/out}
if [ "$1" = --runner ]; then runner=$2; prog=$2; shift 2; else prog=$tree/$1; shift; fi
# The device starts its boot loader (the exe at the tree's root) as WinCE: through the stand-in's loader.
if [ "$(dirname "$prog")" = "$tree" ]; then set -- "$prog" "$@"; prog=$BUILD_DIR/wince/loader.exe; fi
device=(env WINCE_ROOT="$tree/ce" MONO_IOMAP=all LD_PRELOAD="$BUILD_DIR/wince/libwince.so" mono --debug "$prog" "$@")
[ -n "$runner" ] && exec xvfb-run -a -s "-screen 0 480x640x24" "${device[@]}"
# The screen stays on while a program started on it runs (its environment holds the screen's DISPLAY
# and this tree's WINCE_ROOT), as the device stays on; then it ends, with the program's exit code.
exec xvfb-run -a -s "-screen 0 480x640x24" bash -c '
	root=$1; shift; "$@"; rc=$?
	while grep -lszxF "WINCE_ROOT=$root" /proc/[0-9]*/environ | xargs -r grep -lszxF "DISPLAY=$DISPLAY" | grep -q .; do
		sleep 1
	done
	exit $rc' screen "$tree/ce" "${device[@]}"
