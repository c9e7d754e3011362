#!/bin/sh
# Stand-in for the search instance's init script (<datapath>/bin/cvinit.sh start|stop|status), laid out by
# install.sh. The instance runs as the service "Exalead CloudView - <instance>" (<datapath>/config/instance),
# kept as $ADXDIR/services/<service> like the "net" stand-in; status prints the service name when it runs.
cd "$(dirname "$0")/.." || exit 1
inst=$(sed -n 's/^instance=//p' config/instance)
[ -n "$inst" ] || { echo "cvinit.sh: instance not installed" >&2; exit 1; }
svc="${ADXDIR:?ADXDIR not set}/services/Exalead CloudView - $inst"
mkdir -p "$(dirname "$svc")"
case "$1" in
  start) : > "$svc"; echo "Starting Exalead CloudView - $inst" ;;
  stop) rm -f "$svc"; echo "Stopping Exalead CloudView - $inst" ;;
  status) if [ -e "$svc" ]; then echo "Exalead CloudView - $inst"; else echo "stopped"; fi ;;
  *) echo "usage: cvinit.sh start|stop|status" >&2; exit 2 ;;
esac
