#!/bin/sh
# Stand-in for the search engine's install script (install.sh in exalead.files.toolpath, found on the PATH):
#   install.sh -data DIR -port BASEPORT -license FILE -host HOST -instance NAME
# The script validates the license file before it lays out the instance's data folder. No license can be
# validated on this host: every license file is refused (whatever it holds) and nothing is installed.
# The data-folder skeleton next to this script (hostbin/exalead/data) stands for an instance installed elsewhere.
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
echo "install.sh: license not valid: $lic (no license can be validated on this host); instance $inst not installed" >&2
exit 1
