#!/bin/bash
# Stand-in for the unit's RdEPName.bat: writes the Edgeport's name and its ports' COM numbers,
# kept in <unit>/state/edgeport (its name, then a "Port NN: COMxx" line a port).
mkdir -p 'D:\ACTIVE'
{ read -r name; echo "Device Name: $name"; cat; } < "$R320_UNIT/state/edgeport" > 'D:\ACTIVE\EPConfig.txt'
