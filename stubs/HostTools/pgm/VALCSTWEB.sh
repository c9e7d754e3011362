#!/bin/sh
# Stand-in for the application-server program VALCSTWEB (label CREFOLDERS, no values), called through AdxClient
# after a folder's creation on a V14 runtime. Copy it into <ADXDIR>/pgm/ of the host: the application-server
# client stand-in runs it as FOLDER=<session folder> sh VALCSTWEB.sh CREFOLDERS. It lists every folder of the
# application (a directory with an APL.ini) that FOLDERS.xml does not list yet and makes its publication copy
# (X3_PUB/<folder>); out/hostbin/adxd.exe does the work (see stubs/HostTools/AppServer.cs).
: "${BELDELIX_STUBS:?BELDELIX_STUBS must name the folder of the built stand-ins (out/)}"
exec mono "$BELDELIX_STUBS/hostbin/adxd.exe" -p "$FOLDER" "$@"
