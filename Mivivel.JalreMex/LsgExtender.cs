/*
 * Wraps an ISO linestring so its points can be gathered in an int-keyed dictionary during
 * conversion and then written back into the linestring as an array. CopyPoints2Original must run
 * before the instance hash is taken, because GetHashCode2 reads the linestring's own point array,
 * not the dictionary.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Mivivel.General;
using log4net;
using Mivivel.Iso.Xml;
using static Mivivel.Iso.Xml.BasicComponents;

namespace Mivivel.JalreMex
{
    internal class LsgExtender
    {
        private LSG m_originalLsg;

        //To speed up the iso to s3 converting, this dictionary should contain the lsg points
        public Dictionary<int, PNT> PointsDictionary;

        static readonly ILog log = AcLogManager.GetLogger(typeof(LsgExtender));

        public LsgExtender(LSG originalLsg)
        {
            PointsDictionary = new Dictionary<int, PNT>();
            m_originalLsg = originalLsg;
        }

        public LSG OriginalLsg { get { return m_originalLsg; } }

        public int CopyPoints2Original()
        {
            // The array follows the dictionary's enumeration order. If no point has a specified,
            // non-zero altitude, the altitude is marked unspecified on every point. The return
            // value is the number of points copied.
            m_originalLsg.Point = PointsDictionary.Values.ToArray();
            if (m_originalLsg.Point == null) { return -1; }
            if (Array.Find(m_originalLsg.Point, pntX => (pntX.PointUpSpecified == true) && (pntX.PointUp != 0)) == null)
            {
                Array.ForEach(m_originalLsg.Point, pntX => pntX.PointUpSpecified = false);
            }
            return m_originalLsg.Point.Count();
        }

        public int GetHashCode2()
        {
            if ((m_originalLsg.Point == null) || (m_originalLsg.Point.Count() == 0))
            {
                if ((PointsDictionary != null) && (PointsDictionary.Count() > 0))
                { log.Error("PointsDictionary has points but OriginalLsg.Point is empty. Call CopyPoints2Original first!"); }
            }
            return GetHashCode2(m_originalLsg);
        }

        public static int GetHashCode2(LSG lsgA)
        {
            // The hash comes from a sampled string: designator, type and point count, then east
            // and north of indexes 0, 1, 2 and 4, 8, 16 and so on. With 20 points the sampled
            // indexes are 0, 1, 2, 4, 8 and 16, so linestrings that differ only in other points
            // hash alike.
            string lsgA_HashString = lsgA.LinestringDesignator + "|" + lsgA.LinestringType + "|";
            if (lsgA.Point != null)
            {
                lsgA_HashString += lsgA.Point.Length + "|";
                for (int i = 0; i <= 2; i++)//Only the first 3 points and the points at index 4, 8, 16, ... are in the hash
                {
                    if (i >= lsgA.Point.Length)
                    {
                        break;
                    }
                    lsgA_HashString += lsgA.Point[i].PointEast + "|" + lsgA.Point[i].PointNorth + "|";
                }
                for (int i = 4; i < lsgA.Point.Length; i += i)
                {
                    lsgA_HashString += lsgA.Point[i].PointEast + "|" + lsgA.Point[i].PointNorth + "|";
                }
            }
            return lsgA_HashString.GetHashCode();
        }

    }
}
