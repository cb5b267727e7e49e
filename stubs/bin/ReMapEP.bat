#!/bin/bash
# Stand-in for the unit's ReMapEP.bat NAME (ports 01-08) and ReMapEP4.bat NAME (ports 01-04): maps those ports of
# the Edgeport named NAME to COM24 onwards.
ports=8; [ "${0##*/}" = ReMapEP4.bat ] && ports=4
state=$R320_UNIT/state/edgeport
[ "$1" = "$(head -1 "$state")" ] || { echo "No Edgeport named $1" >&2; exit 1; }
awk -v ports=$ports 'NR > 1 && $2 + 0 <= ports { $3 = "COM" ($2 + 23) } 1' "$state" > "$state.new" && mv "$state.new" "$state"
echo "Edgeport $1 ports 01-0$ports on COM24 onwards" | tee -a "$R320_UNIT/state/log" | sed 's/^/[unit] /' >&2
