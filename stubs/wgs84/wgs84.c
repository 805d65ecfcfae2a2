/*
 * Stand-in for Wgs84_32.dll, the maker's Windows coordinate library, which cannot be had here.
 * Only the two functions that the S3 library calls (ISOService.InterpolateLinestringPoints through
 * KRASPoint) are here. The build compiles it into the output folders as libwgs84_32.so.
 *
 * WGS84ToKRAS gives Gauss-Krueger plane coordinates in metres: a transverse Mercator projection on
 * the Krassowski ellipsoid (scale 1 on the central meridian). The datum shift between WGS84 and
 * Krassowski (some hundred metres, the same for neighbouring points) is left out; the callers
 * only use distances between points.
 *
 * ELF names cannot hold the '@' of the Windows entry point, so Mivivel.JalreMex.dll.config (copied
 * beside the assembly) maps _exWGS84ToKras@28 to WGS84ToKras.
 */
#include <math.h>

#define KRAS_A 6378245.0
#define KRAS_F (1.0 / 298.3)
#define DEG2RAD (M_PI / 180.0)

/* Central meridian (degrees) of the 6 degree zone that holds the longitude: 3, 9, 15, ... */
int WGS84Merid(double east)
{
    return (int)(6.0 * floor(east / 6.0)) + 3;
}

/* X is the northing, Y the easting with the zone number in the millions and 500 km false
 * easting. A negative meridian means the zone of the point itself. Returns 0. */
int WGS84ToKras(int meridian, double east, double north, double *retX, double *retY)
{
    double e2 = KRAS_F * (2.0 - KRAS_F), e4 = e2 * e2, e6 = e4 * e2;
    double ep2 = e2 / (1.0 - e2);
    double phi, s, c, t, n, tt, cc, a, m;

    if (meridian < 0)
        meridian = WGS84Merid(east);
    phi = north * DEG2RAD;
    s = sin(phi);
    c = cos(phi);
    t = tan(phi);
    n = KRAS_A / sqrt(1.0 - e2 * s * s);
    tt = t * t;
    cc = ep2 * c * c;
    a = (east - meridian) * DEG2RAD * c;
    m = KRAS_A * ((1.0 - e2 / 4.0 - 3.0 * e4 / 64.0 - 5.0 * e6 / 256.0) * phi
                  - (3.0 * e2 / 8.0 + 3.0 * e4 / 32.0 + 45.0 * e6 / 1024.0) * sin(2.0 * phi)
                  + (15.0 * e4 / 256.0 + 45.0 * e6 / 1024.0) * sin(4.0 * phi)
                  - (35.0 * e6 / 3072.0) * sin(6.0 * phi));

    *retX = m + n * t * (a * a / 2.0 + (5.0 - tt + 9.0 * cc + 4.0 * cc * cc) * pow(a, 4) / 24.0
                         + (61.0 - 58.0 * tt + tt * tt + 600.0 * cc - 330.0 * ep2) * pow(a, 6) / 720.0);
    *retY = n * (a + (1.0 - tt + cc) * pow(a, 3) / 6.0
                 + (5.0 - 18.0 * tt + tt * tt + 72.0 * cc - 58.0 * ep2) * pow(a, 5) / 120.0)
            + 500000.0 + ((meridian + 3) / 6) * 1000000.0;
    return 0;
}
