/*
 * Densifies a line string so that neighbouring points lie no more than a given distance apart.
 * Each point is converted to KRASPoint X/Y using a meridian derived from the first point's east
 * value. The straight-line X/Y distance between consecutive points decides how many points to
 * insert between them. New points are spaced evenly in east/north and copy the left neighbour's
 * point type. Any exception is logged, and the input points are kept.
 */
using System;
using System.Collections.Generic;
using Mivivel.Iso.Xml;
using static Mivivel.Iso.Xml.BasicComponents;
using Mivivel.General;
using log4net;

namespace Mivivel.JalreMex
{
    internal static class ISOService
    {
        private static ILog log = AcLogManager.GetLogger(typeof(ISOService));

        /// <summary>
        /// новый лайнстрипг со вставленными между существующими точками новыми точками
        /// расстояние от старой точки до новой по прямой будет не больше distanceMax_M
        /// все типы на новых точках как у соседней слева
        /// </summary>
        public static LSG InterpolateLinestringPoints(LSG lsgIn, double distanceMax_M)
        {
            LSG lsg = lsgIn;
            List<PNT> pointsNew = new List<PNT>();
            try
            {
                // With fewer than two points there is nothing to interpolate, so the input is
                // returned unchanged.
                if ((lsgIn == null) || (lsgIn.Point == null) || (lsgIn.Point.Length < 2))
                    return lsg;

                PNT pntLeft=null, pntRight=null;
                pntLeft = lsgIn.Point[0];
                pointsNew.Add(pntLeft);
                int Meridian = -1;
                KRASPoint krasLeft = new KRASPoint(Meridian, pntLeft);
                Meridian = WGS84_32.WGS84Merid((double)pntLeft.PointEast);

                for (int ptI = 1; ptI < lsgIn.Point.Length; ptI++)
                {
                    pntRight = lsgIn.Point[ptI];
                    KRASPoint krasRight = new KRASPoint(Meridian, pntRight);
                    // Distance is measured in X/Y, while the new points are interpolated linearly
                    // in PointEast/PointNorth.
                    double x = krasRight.X - krasLeft.X;
                    double y = krasRight.Y - krasLeft.Y;
                    double Distance = Math.Sqrt(Math.Pow(x, 2) + Math.Pow(y, 2));

                    if (Distance > distanceMax_M)
                    {
                        // Example: a Distance of 250 with distanceMax_M 100 gives 2 new points,
                        // and dividing by 3 places them at one and two thirds of the segment. A
                        // Distance of exactly 100 adds none, because the check above is strict.
                        int newPointsCount = (int)(Distance / distanceMax_M);
                        //посчитаем сдвиги на прямой, чтобы выобвлять новые точки
                        double dE = (double)(pntRight.PointEast - pntLeft.PointEast) / (newPointsCount + 1);
                        double dN = (double)(pntRight.PointNorth - pntLeft.PointNorth) / (newPointsCount + 1);

                        for (int ptNewI = 1; ptNewI <= newPointsCount; ptNewI++)
                        {
                            PNT pntNew = new PNT();
                            pntNew.PointType = pntLeft.PointType;
                            pntNew.PointNorth = (decimal)((double)pntLeft.PointNorth + (double)ptNewI * dN);
                            pntNew.PointEast = (decimal)((double)pntLeft.PointEast + (double)ptNewI * dE);
                            pointsNew.Add(pntNew);
                        }
                    }
                    pointsNew.Add(pntRight);

                    // The right point and its converted coordinates become the next left, so each
                    // point is converted only once.
                    pntLeft = pntRight;
                    krasLeft = krasRight;
                }
            }
            catch (Exception ex)
            {
                log.Error("In: ISOService/InterpolateLinestringPoints :" + ex.ToString());
                pointsNew = null;
            }
            finally
            {
			// On an exception the points collected so far are dropped and the input keeps its
			// points.
			if (pointsNew != null && lsgIn != null && lsgIn.Point != null)
			{
                // The array is replaced only when at least one point was inserted; otherwise the
                // original array stays.
                if (pointsNew.Count > lsgIn.Point.Length)	
				{	//sanity check
					lsg.Point = pointsNew.ToArray();
				}
			}
			}
            return lsg;
        }

    }
}
