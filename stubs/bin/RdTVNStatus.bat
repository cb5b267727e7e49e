#!/bin/bash
# Stand-in for the unit's RdTVNStatus.bat: writes the TightVNC service's configuration as the service query prints it.
# The service's start type is kept in <unit>/state/tvn.
mkdir -p 'D:\ACTIVE'
start=$(cat "$R320_UNIT/state/tvn")
code=2; [ "$start" = DEMAND_START ] && code=3
printf 'SERVICE_NAME: tvnserver\n        START_TYPE         : %s   %s\n' $code "$start" > 'D:\ACTIVE\TvnStatus.txt'
