#!/bin/sh
# Plain stand-in for the eDrawings print program (CAD.eDrawingsHelperPath for CaldaZa's CEDrawingsHelper):
# eDrawings can't be had here, so a CAD file is never printed. It takes the helper's arguments
# (print "file" "printer" copies grayscale "range" "log" orientation scale), notes the refusal in
# the helper's log and exits with 1, which the helper reports as a failed print.
[ "$1" = "print" ] || { echo "usage: $0 print file printer copies grayscale range log orientation scale" >&2; exit 2; }
[ -n "$7" ] && echo "eDrawings stand-in: '$2' not printed on '$3' (eDrawings is not available here)" >> "$7"
exit 1
