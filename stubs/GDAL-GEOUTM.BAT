#!/bin/sh
# Stand-in for the install's GDAL-GEOUTM.BAT: GDAL/GEOUTM-GEO.TXT holds "longitude latitude" in WGS 84;
# GDAL's gdaltransform writes "easting northing height" in EPSG:$1 to GDAL/GEOUTM-UTMX.TXT.
cd "$(dirname "$0")/GDAL" || exit 1
gdaltransform -s_srs EPSG:4326 -t_srs "EPSG:$1" < GEOUTM-GEO.TXT > GEOUTM-UTMX.TXT || : > GEOUTM-UTMX.TXT
