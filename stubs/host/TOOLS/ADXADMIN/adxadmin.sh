#!/bin/sh
# Stand-in for a component's admin script on a remote host (this machine plays the host): it hands its
# arguments (-l lang -t path -d path -p request -r reply [-n n] [-dir_log dir]) to out/hostbin/adxadmin.exe,
# which answers the x3webadmin request from the component's state (TOOLS/ADXADMIN/state/*.xml).
# To seed a component: copy stubs/host/TOOLS (also built to out/hostbin/host/TOOLS) into <component path>/,
# keeping this file executable. The component family (WEB, REPORT, SERVERJAVA) is taken from the module of
# $ADXDIR/inst/adxinstalls.xml whose component.<family>.path is <component path>; without such a module,
# write it in <component path>/TOOLS/ADXADMIN/family (e.g. echo WEB > .../TOOLS/ADXADMIN/family).
# BELDELIX_STUBS (set by the stand-in host for every command) names the out/ folder.
: "${BELDELIX_STUBS:?BELDELIX_STUBS must name the folder of the built stand-ins (out/)}"
exec mono "$BELDELIX_STUBS/hostbin/adxadmin.exe" "$@"
