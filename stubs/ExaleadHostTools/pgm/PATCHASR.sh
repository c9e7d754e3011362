#!/bin/sh
# Stand-in for the application server's program PATCHASR on the stand-in host: copy to <ADXDIR>/pgm/.
# The application-server stand-in runs it as: FOLDER=<folder> sh PATCHASR.sh <label> <values...>;
# out/hostbin/exalead/patchasr.exe does the work (see stubs/ExaleadHostTools/PatchAsr.cs).
: "${BELDELIX_STUBS:?BELDELIX_STUBS must name the folder of the built stand-ins (out/)}"
exec mono "$BELDELIX_STUBS/hostbin/exalead/patchasr.exe" "$FOLDER" "$@"
