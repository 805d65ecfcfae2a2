/*
 * Holds one compressed contour node: a contour ID, a node type, a latitude and longitude delta and
 * an altitude, packed into a 16-byte record. InitWithData fills it from a record's data bytes, and
 * Write produces the same layout with a fresh checksum. When the node becomes an ISO point, its
 * deltas are added to the point left by the contour's previous record. Records must therefore be
 * processed in file order, with pnt_LAST carried from one call to the next.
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
	class S3ABContourCompressed : S3Record, IS3ContourRecord
	{
        static readonly ILog log = AcLogManager.GetLogger(typeof(S3ABContourCompressed));

		/// <summary>
		/// 4 header bytes + contour ID 1 + node type 1 + two floats 8 + altitude ushort 2 = 16.
		/// </summary>
		private const byte FIXED_LENGTH = 16;	// Fixed length of the records

		private byte m_bContourID;				// Contour ID
		private NodeTypeEnum m_nNodeType;			// Type of node
		private float m_fDeltaLongitude;		// Longitude
		private float m_fDeltaLatitude;			// Latitude
		private double m_dblAltitude;			// Altitude

		public byte ContourID { get { return m_bContourID; } }
		public NodeTypeEnum NodeType { get { return m_nNodeType; } }
		public float DeltaLongitude { get { return m_fDeltaLongitude; } }
		public float DeltaLatitude { get { return m_fDeltaLatitude; } }
		public double Altitude { get { return m_dblAltitude; } }

		public S3ABContourCompressed()
		{
			m_bFixedLength = FIXED_LENGTH;
		}

		public S3ABContourCompressed(byte bContourID,
								byte bNodeType,
								float fDeltaLatitude,
								float fDeltaLongitude,
								double dblAltitude)
		{
			m_bFixedLength = FIXED_LENGTH;
			m_bStartFlag = STARTFLAG;
			m_bLength = FIXED_LENGTH;
			m_bType = RECORD_TYPE_CONTOUR_COMPRESSED;
			m_bChecksum = 0;			// We calculate this when we write it out.

			m_bContourID = bContourID;
			m_nNodeType = (NodeTypeEnum)bNodeType;
			m_fDeltaLatitude = fDeltaLatitude;
			m_fDeltaLongitude = fDeltaLongitude;
			m_dblAltitude = dblAltitude;
		}

		public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
		{
			m_bType = bType;
			m_bContourID = br.ReadByte();
			// The node type byte passes through S3Service.QuirkContourNodeType before it is
			// stored.
			m_nNodeType = S3Service.QuirkContourNodeType((NodeTypeEnum)br.ReadByte());
			m_fDeltaLatitude = br.ReadSingle();
			m_fDeltaLongitude = br.ReadSingle();
			m_dblAltitude = br.ReadUInt16();
			// Altitude is stored in eighths with an offset of 2500. Raw 20000 gives 20000/8 - 2500
			// = 0 and raw 20008 gives 1, so the range is -2500 to 5691.875.
			m_dblAltitude = ((m_dblAltitude * 1 / 8) - 2500);
		}

        public bool AssignTo(PNT targetPoint, ref PNT pnt_LAST)
        {
            targetPoint.PointType = PNTA.other;
            // pnt_LAST must not be null here, because the deltas are added to its coordinates. For
            // example, north 50.0 plus delta 0.0001 gives 50.0001. Assigning targetPoint to
            // pnt_LAST lets the next compressed record chain from this one.
            targetPoint.PointNorth = pnt_LAST.PointNorth + Convert.ToDecimal(DeltaLatitude);
            targetPoint.PointEast = pnt_LAST.PointEast + Convert.ToDecimal(DeltaLongitude);
            // Convert.ToInt32 rounds the altitude to the nearest integer rather than truncating
            // it.
            targetPoint.PointUp = Convert.ToInt32(Altitude);
            targetPoint.PointDesignator = string.Empty;
            pnt_LAST = targetPoint;
            return true;            
        }


        public int CopyPointsTo(Dictionary<int, PNT> dictionary, ref PNT pnt_LAST)
        {
            // The deltas build on pnt_LAST, the point that the contour's previous record left.
            PNT point = new PNT();
            AssignTo(point, ref pnt_LAST);
            int pntId;
            // Start and end nodes use their enum values as keys, so a second start or end node in
            // one dictionary makes Add throw. Other nodes get -Count: 0 for an empty dictionary,
            // -3 after three entries.
            switch (NodeType)
            {
                case NodeTypeEnum.A_StartingPointS3:
                    {
                        pntId = (int)NodeTypeEnum.A_StartingPointS3;
                        break;
                    }
                case NodeTypeEnum.B_EndingPointS3:
                    {
                        pntId = (int)NodeTypeEnum.B_EndingPointS3;
                        break;
                    }
                default:
                    {
                        pntId = -dictionary.Count;
                        break;
                    }
            }
            dictionary.Add(pntId, point);
            return 1;
        }

       

		public void Write(BinaryWriter bw)
		{
			m_ChecksumBytes = new List<byte>();

			ToByteList(StartFlag);
			ToByteList(m_bLength);
			ToByteList(m_bType);
			ToByteList(m_bChecksum);
			ToByteList(m_bContourID);				
			ToByteList((byte)m_nNodeType);
			ToByteList(m_fDeltaLatitude);
			ToByteList(m_fDeltaLongitude);

            // Inverse of the read scaling: altitude 0 gives (0 + 2500) * 8 = 20000.
            // Convert.ToUInt16 rounds and throws an OverflowException for altitudes outside -2500
            // to 5691.875.
            ToByteList((ushort)(Convert.ToUInt16((m_dblAltitude + 2500d) * 8)));

			// Fills byte 3 with the XOR of the other bytes; the checksum placeholder written above
			// only reserves that slot.
			RecalculateChecksum();
			bw.Write(m_ChecksumBytes.ToArray());
		}

		public override string ToString()
		{
			return string.Format("{0} (ContId:{1}; NodeType:{2}; DeltaLat:{3:0.00000}, DeltaLong:{4:0.00000}; Alt:{5:0.00})",
										base.ToString(),
										m_bContourID, m_nNodeType, m_fDeltaLatitude, m_fDeltaLongitude, m_dblAltitude);
		}
	}
}
