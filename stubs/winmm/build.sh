#!/bin/sh
# Builds the winmm.dll stand-in (libwinmm.so) beside this script.
cd "$(dirname "$0")" && gcc -O2 -Wall -shared -fPIC -o libwinmm.so winmm.c -ldl -lpthread -lm
