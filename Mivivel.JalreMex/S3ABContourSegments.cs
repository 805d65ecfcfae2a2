/*
 * Holds a contour segment record: an absolute start point followed by further points stored as
 * float offsets from it. InitWithData decodes all points at once. CopyPointsTo adds them to the
 * contour's point dictionary and leaves pnt_LAST on the final point, so a following compressed
 * record can chain from it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using static Mivivel.Iso.Xml.BasicComponents;
using Mivivel.General;
using log4net;

namespace Mivivel.JalreMex
{
	class S3ABContourSegments : S3Record, IS3ContourRecord
	{
		private byte m_bContourID;
		private double m_dblLongitude0;
		private double m_dblLatitude0;
		private float m_fAltitude0;
		private List<PNT> m_points1ToN;

        static readonly ILog log = AcLogManager.GetLogger(typeof(S3ABContourSegments));

		public byte ContourID { get { return m_bContourID; } }
		public NodeTypeEnum NodeType { get { return NodeTypeEnum.ContinousPointS3; } }

		public S3ABContourSegments()
		{
			m_bFixedLength = 0; // This is a variable length record
		}

		public override bool IsValid()
		{
			// 4 header + count 1 + ID 1 + two doubles 16 + float 4 = 26 bytes, and each of the
			// further points adds 10 bytes.
			return (m_bLength == 26 + (10 * m_points1ToN.Count));
		}

		public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
		{
			m_bType = bType;
			// The count includes the start point. A count of 3 yields two further points and an
			// expected length of 26 + 20 = 46, while a count of 0 or 1 yields none.
			byte bNumPoints = br.ReadByte();
			m_bContourID = br.ReadByte();
            m_dblLatitude0 = br.ReadDouble();
            m_dblLongitude0 = br.ReadDouble();
			m_fAltitude0 = br.ReadSingle();

            m_points1ToN = new List<PNT>();
			for (byte i = 1; i < bNumPoints; i++)
			{
                PNT point = new PNT();
                point.PointType = PNTA.other;
                // Each offset is added to the start point, not to the previous point, so offsets
                // do not accumulate along the segment.
                point.PointNorth = Convert.ToDecimal(m_dblLatitude0 + br.ReadSingle());
                point.PointEast = Convert.ToDecimal(m_dblLongitude0 + br.ReadSingle());
                double pointAlt = br.ReadUInt16();
                // Same scaling as compressed contours: eighths with an offset of 2500, so raw
                // 20000 gives 0.
                point.PointUp = Convert.ToInt32((pointAlt * 1 / 8) - 2500);
                point.PointDesignator = String.Empty;
                m_points1ToN.Add(point);
                
			}
		}

        public bool AssignTo(PNT targetPoint, ref PNT pnt_LAST)
        {
		    targetPoint.PointType = PNTA.other;
            // The start point is absolute, so the previous point is not needed.
            targetPoint.PointNorth = Convert.ToDecimal(m_dblLatitude0);
            targetPoint.PointEast = Convert.ToDecimal(m_dblLongitude0);
            // Convert.ToInt32 rounds the float altitude to the nearest integer.
            targetPoint.PointUp = Convert.ToInt32(m_fAltitude0);
            targetPoint.PointDesignator = String.Empty;
            pnt_LAST = targetPoint;
            return true;            
        }

        public int CopyPointsTo(Dictionary<int, PNT> dictionary, ref PNT pnt_LAST)
        {
            // pnt_LAST is cleared and then set again by AssignTo to the absolute start point.
            pnt_LAST = null;
            PNT point = new PNT();
            AssignTo(point, ref pnt_LAST);
            // Keys are -Count at each insertion, so an empty dictionary receives 0, -1, -2 and so
            // on for the start point and the further points.
            dictionary.Add(-dictionary.Count, point);
            foreach (PNT pnt in m_points1ToN)
            {
                dictionary.Add(-dictionary.Count, pnt);
                pnt_LAST = pnt;
            }
            // The return value counts every point added, the start point included.
            return 1 + m_points1ToN.Count;
        }


		public override string ToString()
		{
			return string.Format("{0} (ContId:{1}; NodeType:{2}; Lat:{3:0.00000}, Long:{4:0.00000}; Alt:{5:0.00}; FurtherPoints: {6})",
										base.ToString(),
										m_bContourID, NodeType, m_dblLatitude0, m_dblLongitude0,
										m_fAltitude0, m_points1ToN.Count);
		}



	}
}
