#!/bin/bash
# Stand-in for the unit's SetTvnStartup.bat: sets the TightVNC service to start on demand.
echo DEMAND_START > "$R320_UNIT/state/tvn"
echo "TightVNC service on demand start" | tee -a "$R320_UNIT/state/log" | sed 's/^/[unit] /' >&2
