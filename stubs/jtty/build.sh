#!/bin/sh
# Builds the stand-in for jtty_seldetec.dll: stubs/jtty/libjtty_seldetec.so
cd "$(dirname "$0")" && gcc -O2 -shared -fPIC -o libjtty_seldetec.so jtty_seldetec.c -lm
