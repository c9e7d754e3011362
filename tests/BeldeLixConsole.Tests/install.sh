#!/bin/sh
# Stand-in for the search engine's install script (install.sh in exalead.files.toolpath, found on the PATH):
#   install.sh -data DIR -port BASEPORT -license FILE -host HOST -instance NAME
# Checks the license file, then lays out the instance's data folder from the skeleton next to this
# script (hostbin/exalead/data: bin/cvinit.sh, postinstall.sh, buildgct; config/*.xml), copies the
# license into it and records the instance name, port and host in DIR/config/instance.
while [ $# -gt 0 ]; do
  case "$1" in
    -data) data="$2"; shift ;;
    -port) port="$2"; shift ;;
    -license) lic="$2"; shift ;;
    -host) host="$2"; shift ;;
    -instance) inst="$2"; shift ;;
    *) echo "install.sh: unknown option $1" >&2; exit 2 ;;
  esac
  shift
done
if [ -z "$data" ] || [ -z "$port" ] || [ -z "$inst" ]; then echo "install.sh: -data, -port and -instance are required" >&2; exit 2; fi
if [ ! -f "$lic" ]; then echo "install.sh: license file not found: $lic" >&2; exit 1; fi
skel="$(dirname "$0")/exalead/data"
mkdir -p "$data/javabin" "$data/run" || exit 1
cp -R "$skel/bin" "$skel/config" "$data/" && chmod +x "$data/bin/"* || exit 1
cp "$lic" "$data/license.txt" || exit 1
printf 'instance=%s\nport=%s\nhost=%s\n' "$inst" "$port" "$host" > "$data/config/instance"
echo "Instance $inst installed in $data (base port $port)"
