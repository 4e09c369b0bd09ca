#!/bin/sh
# Builds the card reader stand-in: libwinscard.so (also reached as libmcscm.so) and mkcard.
set -e
cd "$(dirname "$0")"
cc -O2 -Wall -shared -fPIC -o libwinscard.so cardreader.c -lpthread
ln -sf libwinscard.so libmcscm.so
cc -O2 -DMKCARD -o mkcard cardreader.c
