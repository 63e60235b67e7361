#!/bin/sh
# Stand-in for the install's GDAL-UTMGEO.BAT: GDAL/UTMGEO-UTM.TXT holds "northing easting" in EPSG:$1;
# GDAL's gdaltransform writes "longitude latitude height" in WGS 84 to GDAL/UTMGEO-GEOX.TXT.
cd "$(dirname "$0")/GDAL" || exit 1
awk '{ print $2, $1 }' UTMGEO-UTM.TXT | gdaltransform -s_srs "EPSG:$1" -t_srs EPSG:4326 > UTMGEO-GEOX.TXT || : > UTMGEO-GEOX.TXT
