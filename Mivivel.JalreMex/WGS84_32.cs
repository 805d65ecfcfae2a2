/*
 * P/Invoke bindings to Wgs84_32.dll for meridian lookup and conversion between WGS84 and KRAS
 * coordinates.
 */
using System.Runtime.InteropServices;

namespace Mivivel.JalreMex
{
    static class WGS84_32
    {
        [DllImport("Wgs84_32.dll", EntryPoint = "WGS84Merid")]
        public static extern int WGS84Merid(double east);

        [DllImport("Wgs84_32.dll", EntryPoint = "_exWGS84ToKras@28")]
        public static extern int WGS84ToKRAS(int meridian, double east, double north, ref double retX, ref double retY);

        [DllImport("Wgs84_32.dll", EntryPoint = "_exKrasToWGS84@24")]
        public static extern int KRASToWGS84(double x, double y, ref double retEast, ref double retNorth);
    }
}
