#!/bin/sh
# Stand-in for QGIS's OSGeo4W Shell, which "3) Run goTiff.bat in OSGEO Shell" starts on Linux when
# DaldaRix/Settings.txt has OSGEO4WSHELL=<this file>: a shell on the terminal the program was
# started from (GDAL's gdal2tiles comes with Debian's gdal-bin); the program waits until it exits.
echo "OSGeo4W Shell stand-in"
exec sh -i
