#!/bin/sh
# Stand-in for the Windows process loader: the POS starts <Driver1Path>/EPSON2G.EXE (HAS2G.EXE,
# HASAR.EXE). Those names link here; this runs the built driver of that name with mono (under
# Xvfb when there is no display), passing the arguments through and returning its exit code.
name=$(basename "$0" .EXE)
exe=$(ls "$(dirname "$(readlink -f "$0")")"/../../00?_*/src/bin/*/net48/"$name".exe | head -n 1)
export MONO_IOMAP=all LANG=es_AR.UTF-8
if [ -n "$DISPLAY" ]; then exec mono "$exe" "$@"; fi
exec xvfb-run -a mono "$exe" "$@"
