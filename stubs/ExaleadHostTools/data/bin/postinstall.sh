#!/bin/sh
# Stand-in for the instance's post-install (<datapath>/bin/postinstall.sh --numberOfIndexSlices=N): records
# the number of index slices in config/slices.
cd "$(dirname "$0")/.." || exit 1
case "$1" in
  --numberOfIndexSlices=*) n="${1#*=}" ;;
  *) echo "usage: postinstall.sh --numberOfIndexSlices=N" >&2; exit 2 ;;
esac
case "$n" in ''|*[!0-9]*) echo "postinstall.sh: bad number of slices: $n" >&2; exit 2 ;; esac
echo "$n" > config/slices || exit 1
echo "Post-install done ($n index slices)"
