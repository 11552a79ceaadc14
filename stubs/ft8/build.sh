#!/bin/sh
# Builds the FT8 DLL stand-in libft8_seldetec.so (needs wsjtx's jt9, ft8code, ft4code at run time).
cd "$(dirname "$0")" && gcc -O2 -Wall -shared -fPIC -o libft8_seldetec.so ft8_seldetec.c -lm -lpthread
