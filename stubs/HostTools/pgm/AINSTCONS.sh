#!/bin/sh
# Stand-in for the application-server program AINSTCONS (label INIT_CONSOLE <folder> "" ""), called through
# AdxClient when a folder is created (import, copy, duplicate). Copy it into <ADXDIR>/pgm/ of the host: the
# application-server client stand-in runs it as FOLDER=<session folder> sh AINSTCONS.sh INIT_CONSOLE values...
# It lists the folder in its application's FOLDERS.xml and makes its publication copy (X3_PUB/<folder>);
# out/hostbin/adxd.exe does the work (see stubs/HostTools/AppServer.cs) and answers 0=<folder>, 1=1 (done) or 0,
# 2=<trace file>.
: "${BELDELIX_STUBS:?BELDELIX_STUBS must name the folder of the built stand-ins (out/)}"
exec mono "$BELDELIX_STUBS/hostbin/adxd.exe" -p "$FOLDER" "$@"
