#!/bin/sh
# The project's tests: FT8Win's (VB, net48 under Mono and Xvfb, with the stand-ins) and DalbeTor's (C#, net8.0).
set -e
raiz="$(cd "$(dirname "$0")" && pwd)"
sh "$raiz/stubs/build.sh"
dotnet build "$raiz/tests/FT8Win.Tests/FT8Win.Tests.vbproj" -v q
# A home of their own: the tests write the log, the pending queues and the settings there.
casa="$(mktemp -d)"
HOME="$casa" LD_LIBRARY_PATH="$raiz/stubs/winmm:$raiz/stubs/ft8:$raiz/stubs/jtty" MONO_IOMAP=all \
  xvfb-run -a mono "$raiz/tests/FT8Win.Tests/bin/Debug/net48/FT8Win.Tests.exe"
rm -rf "$casa"
dotnet test "$raiz/tests/DalbeTor.Tests"
