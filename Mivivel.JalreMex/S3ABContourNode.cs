/*
 * Holds one contour node record: a contour ID, a node type, latitude, longitude, altitude and a
 * note. The record is either read from a binary stream by InitWithData or set through the full
 * constructor. AssignTo copies the position and note into an ISO XML PNT. CopyPointsTo wraps that
 * PNT in a new entry of a dictionary, keyed by node type. Write rebuilds the whole record in
 * m_ChecksumBytes on every call: it computes the length byte from the encoded note, optionally
 * adds zero padding towards 250, then recalculates the checksum before handing the bytes to the
 * writer.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using static Mivivel.Iso.Xml.BasicComponents;
using Mivivel.General;
using log4net;

namespace Mivivel.JalreMex
{
    class S3ABContourNode : S3Record, IS3ContourRecord
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_CONTOUR;
        #region Fields

        System.Byte m_bContourID;
        NodeTypeEnum m_nNodeType;
        System.Double m_dblLongitude;
        System.Double m_dblLatitude;
        float m_fAltitude;
        System.String m_sNoteString;

        private static ILog log = AcLogManager.GetLogger(typeof(S3ABContourNode));

        #endregion

        #region  Properties

        public System.Byte ContourID
        {
            get { return m_bContourID; }
        }

        public NodeTypeEnum NodeType
        {
            get { return m_nNodeType; }
        }

        public System.Double Longitude
        {
            get { return m_dblLongitude; }
        }

        public System.Double Latitude
        {
            get { return m_dblLatitude; }
        }

        public float Altitude
        {
            get { return m_fAltitude; }
        }

        public string NoteString
        {
            set
            {
                if (value == null)
                    m_sNoteString = string.Empty;
                else
                   m_sNoteString = value; 
            }
            get { return m_sNoteString; }
        }

        #endregion
        #region  Constructors

        public S3ABContourNode()
        {
            // Only the fixed length is set here; the other fields keep their defaults until
            // InitWithData fills them.
            m_bFixedLength = 0;
        }

        public S3ABContourNode(System.Byte bContourID, System.Byte bNodeType, System.Double dblLatitude, System.Double dblLongitude,
            float fAltitude, string sNoteString)
        {
            m_bFixedLength = 0;

            m_bStartFlag = STARTFLAG;
            m_bType = RECORD_TYPE;
            m_bChecksum = 0;

            m_bContourID = bContourID;
            // The byte is cast straight to the enum, without the S3Service mapping that
            // InitWithData applies to values it reads.
            m_nNodeType = (NodeTypeEnum)bNodeType;
            m_dblLatitude = dblLatitude;
            m_dblLongitude = dblLongitude;
            m_fAltitude = fAltitude;
            this.NoteString = sNoteString;

            m_bLength = 0;
        }

        #endregion

        #region IS3ContourRecord Members

        /// <summary>
        /// Reads the body in stream order: ID byte, node-type byte, latitude and longitude doubles,
        /// altitude single and a one-byte note length, which is 23 bytes before any note text.
        /// </summary>
        public override void InitWithData(System.Byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;
            m_bContourID = br.ReadByte();
            m_nNodeType = S3Service.QuirkContourNodeType((NodeTypeEnum)br.ReadByte());
            m_dblLatitude = br.ReadDouble();
            m_dblLongitude = br.ReadDouble();
            m_fAltitude = br.ReadSingle();

            System.Byte bStrLen = br.ReadByte();
            // A byte cannot be negative, so this only catches a zero length, meaning no note bytes
            // follow.
            if (bStrLen <= 0)
            {
                m_sNoteString = string.Empty;
                return;
            }
            // The prefix counts every note byte, so a prefix of 5 consumes exactly 5 bytes, and
            // that count is passed on for decoding.
            System.Byte[] bytArrTmp = br.ReadBytes((System.Int32)bStrLen);
            m_sNoteString = S3Service.UTF8OrUTF16ToString(bytArrTmp, bStrLen);
        }

        public bool AssignTo(Mivivel.Iso.Xml.BasicComponents.PNT targetPoint, ref PNT pnt_LAST)
        {
            //Anpasen der Felder im PNTXml
            targetPoint.PointType = PNTA.other;
            targetPoint.PointNorth = System.Convert.ToDecimal(this.Latitude);
            targetPoint.PointEast = System.Convert.ToDecimal(this.Longitude);
            // Convert.ToInt32 rounds to the nearest whole number with halves going to even, so an
            // altitude of 12.5 becomes 12 and 13.5 becomes 14.
            targetPoint.PointUp = System.Convert.ToInt32(this.Altitude);

            targetPoint.PointDesignator = m_sNoteString;
            //PNTXml wird zur Referenz für die nächste Punktberechnung
            pnt_LAST = targetPoint;
            return true;
        }

        /// <summary>
        /// Adds one new point and returns 1. Starting and ending nodes are keyed by their enum
        /// value; any other node gets the negated current count, e.g. -3 when three points are
        /// already present.
        /// </summary>
        public int CopyPointsTo(System.Collections.Generic.Dictionary<int, PNT> dictionary, ref Mivivel.Iso.Xml.BasicComponents.PNT pnt_LAST)
        {
            pnt_LAST = null;
            PNT pnt = new PNT();
            this.AssignTo(pnt, ref pnt_LAST);
             int pntType;
            switch(this.NodeType)
            {
                case NodeTypeEnum.ContinousPointS3:
                      pntType = -dictionary.Count;
                    break;
                case NodeTypeEnum.A_StartingPointS3:
                    pntType = (int)NodeTypeEnum.A_StartingPointS3;
                    break;
                case NodeTypeEnum.B_EndingPointS3:
                    pntType = (int)NodeTypeEnum.B_EndingPointS3;
                      break;
                default:
                      pntType = -dictionary.Count;
                    break;
            }
            try
            {
                  // Dictionary.Add throws on an existing key, so a second A or B node, or a
                  // negated count already taken, raises an ArgumentException that reaches the
                  // caller.
                  dictionary.Add(pntType,pnt);
            }
            catch(Exception e)
            {
                throw e;
            }
            return 1;
        }

        public void Write(System.IO.BinaryWriter bw, System.Boolean unicodeIsUTF8, System.Boolean enlargeTo250)
        {
            // Start flag and type are reset on each call, so a record filled by InitWithData is
            // written under this class's RECORD_TYPE.
            m_bStartFlag = STARTFLAG;
            m_bType = RECORD_TYPE;

            if (null == m_sNoteString)
                m_sNoteString = string.Empty; // cmt is empty

            // The note budget of 228 bytes loses room for the terminator: 227 for UTF-8 and 226
            // for UTF-16, which keeps the length byte at most 27 + 228 = 255.
            System.Int32 iMaxByteCount = 250 - 2 - 20;
            byte [] note;

            if (unicodeIsUTF8)
            {
                iMaxByteCount--;
                note = System.Text.UTF8Encoding.UTF8.GetBytes(m_sNoteString);
            }
            else
            {
                iMaxByteCount -= 2;
                note = System.Text.UTF8Encoding.Unicode.GetBytes(m_sNoteString);
            }
            if (note.Length > iMaxByteCount)
            {
                Array.Resize<byte>(ref note, iMaxByteCount);
            }

            // The count includes the terminator written below, one zero byte for UTF-8 or a zero
            // UInt16 for UTF-16; an empty note writes only a zero count and no terminator.
            int iNoteByteCount;
            if (0 == note.Length)
                iNoteByteCount = 0;
            else if (unicodeIsUTF8)
                iNoteByteCount = note.Length + 1;
            else
                iNoteByteCount = note.Length + 2;

            // For a two-character ASCII note in UTF-8 the count is 3 and the length is 30.
            m_bLength = (byte)(27 + iNoteByteCount);

            int iFillUpBytes = 0;
            if (enlargeTo250)
            {
                // Padding is 250 minus Length; if Length reports the 30 computed above, 220 zero
                // bytes are appended after the note.
                iFillUpBytes = 250 - Length;
                if (iFillUpBytes > 0)
                {
                    m_bLength += (byte)iFillUpBytes;                  }
            }

            m_ChecksumBytes = new System.Collections.Generic.List<System.Byte>();

            ToByteList(this.StartFlag);
            ToByteList(this.Length);
            ToByteList(m_bType);
            ToByteList(m_bChecksum);
            ToByteList(m_bContourID);
            ToByteList((byte)m_nNodeType);
            ToByteList(m_dblLatitude);
            ToByteList(m_dblLongitude);
            ToByteList(m_fAltitude);

            ToByteList((byte)iNoteByteCount);
            if (iNoteByteCount > 0)
            {
                this.ToByteList(note);
                if (unicodeIsUTF8)
                    this.ToByteList((byte)0);
                else
                    this.ToByteList((UInt16)0);
            }

            if (iFillUpBytes > 0)
            {
                byte[] fillUp = new byte[iFillUpBytes];
                this.ToByteList(fillUp);
            }

            // Runs after the last byte is added, so the padding is part of the list it works on.
            this.RecalculateChecksum();
            bw.Write(m_ChecksumBytes.ToArray());
        }

        /// <summary>
        /// A node is valid when any of longitude, latitude or altitude lies farther than 1e-9 from
        /// zero; a node at 0,0 with altitude 0 is rejected.
        /// </summary>
        public override bool IsValid()
        {
            const double C_EPSILON = 0.000000001;
            return (System.Math.Abs(m_dblLongitude) > C_EPSILON ||
                System.Math.Abs(m_dblLatitude) > C_EPSILON ||
                System.Math.Abs(m_fAltitude) > C_EPSILON);
        }

        public override string ToString()
        {
            return string.Format("{0} (ContId:{1}; NodeType:{2}; Lat:{3:0.00000}, Long:{4:0.00000}; Alt:{5:0.00}; Note:'{6}'; RecLen: {7})",
                base.ToString(), this.m_bContourID, this.m_nNodeType, m_dblLatitude, this.m_dblLongitude, m_fAltitude, this.m_sNoteString, this.m_bLength);
        }

        #endregion
    }
}
