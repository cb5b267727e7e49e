#!/bin/bash
# Stand-in for the unit's StartTvn.bat: starts the TightVNC server.
echo "TightVNC server started" | tee -a "$R320_UNIT/state/log" | sed 's/^/[unit] /' >&2
