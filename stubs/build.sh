#!/bin/sh
# Builds the native stand-ins (sound card, FT8 DLL, JTTY engine) beside their sources.
set -e
d="$(dirname "$0")"
sh "$d/winmm/build.sh"
sh "$d/ft8/build.sh"
sh "$d/jtty/build.sh"
