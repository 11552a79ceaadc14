#!/bin/sh
# Starts FT8Win under Mono with the stand-ins of stubs/ (sound card, FT8 DLL, JTTY engine).
# SELDETEC_WAV_IN: WAV the sound card "hears" (12000 Hz, 16-bit mono, looped, aligned to UTC).
# SELDETEC_WAV_OUT: WAV where what is transmitted is written. Without a display, run it inside xvfb-run -a.
raiz="$(cd "$(dirname "$0")" && pwd)"
[ -f "$raiz/stubs/winmm/libwinmm.so" ] || sh "$raiz/stubs/build.sh"
[ -f "$raiz/src/bin/Debug/net48/FT8Win.exe" ] || dotnet build "$raiz/src/App.vbproj" -v q
export LD_LIBRARY_PATH="$raiz/stubs/winmm:$raiz/stubs/ft8:$raiz/stubs/jtty${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export MONO_IOMAP=all
exec mono "$raiz/src/bin/Debug/net48/FT8Win.exe" "$@"
