#!/bin/sh
# Stand-in for the search application's password encryption (<exalead.tools.path>/Encrypt.sh <password>):
# prints the password's encrypted form (SHA-256, hexadecimal), with no line end.
[ $# -eq 1 ] || { echo "usage: Encrypt.sh password" >&2; exit 2; }
printf '%s' "$1" | sha256sum | cut -d' ' -f1 | tr -d '\n'
