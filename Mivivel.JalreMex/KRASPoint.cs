/*
 * Stores the X and Y that WGS84ToKRAS computes from a point's east/north values.
 */
namespace Mivivel.JalreMex
{
	internal class KRASPoint
	{
		public double X, Y;

		public KRASPoint(int meridian, Iso.Xml.BasicComponents.PNT pnt)
		{
			WGS84_32.WGS84ToKRAS(meridian, (double)pnt.PointEast, (double)pnt.PointNorth, ref X, ref Y);
		}
	}
}
