#!/bin/sh
# Stand-in for the application-server program PATCHABI (called through AdxClient as PATCHABI:MAJBIAR and
# PATCHABI:MAJBIARV3): it imports the BIAR file of the folder into the Business Objects server. Copy it into
# <ADXDIR>/pgm/ of the host that runs the program; the application-server client stand-in runs it as
# FOLDER=<folder> sh PATCHABI.sh LABEL values..., and each output line "N=value" is returned parameter N.
# The import is recorded in $ADXDIR/busobj-cms/biar (folder and date, one a line); the trace file
# $ADXDIR/tmp/PATCHABI_<folder>.tra says "BIAR File Imported successfully".
#   MAJBIAR (profile, user, password)            -> 2=<trace file>
#   MAJBIARV3 (profile, user, report, proc, logs) -> 2=1 (done), 3=<trace file>, 4=<message>
label="$1"
cms="${ADXDIR:?ADXDIR must name the host folder}/busobj-cms"
mkdir -p "$cms" "$ADXDIR/tmp"
trace="$ADXDIR/tmp/PATCHABI_${FOLDER}.tra"
echo "$FOLDER $(date '+%Y-%m-%d %H:%M:%S')" >> "$cms/biar"
echo "Folder $FOLDER: BIAR File Imported successfully" > "$trace"
case "$label" in
	MAJBIAR) echo "2=$trace" ;;
	MAJBIARV3) echo "2=1"; echo "3=$trace"; echo "4=Folder $FOLDER: BIAR File Imported successfully" ;;
	*) echo "PATCHABI: unknown label $label" >&2; exit 1 ;;
esac
