// ###########################################################
// ###    Custom classes, used for processing an S3 file ...
// ###########################################################

using System;
using System.IO;
using System.Collections.Generic;
using static Mivivel.Iso.Xml.BasicComponents;
using Mivivel.Iso.Xml;
using System.Text;

namespace Mivivel.JalreMex
{
    internal class S3TotalBoundaryArea : S3Record
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_BOUNDARY;
        private float m_fTotalBoundaryAarea;

        public S3TotalBoundaryArea()
        {
            // 8 bytes of fixed payload; only the 4-byte float area is read here.
            m_bFixedLength = 8;
        }

        public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;
            m_fTotalBoundaryAarea = br.ReadSingle();
        }

        public override string ToString()
        {
            return string.Format("{0} [TotalBoundaryArea: {1:#,##0.0000} ha]", base.ToString(), m_fTotalBoundaryAarea);
        }
    }

   internal class S3UnicodeMarker : S3Marker
    {
       public new const byte RECORD_TYPE = S3Record.RECORD_TYPE_MARKER_UNICODE;
        private byte m_bLabelLength;
        private byte[] m_LabelData;

        public byte LabelLength
        {
            get { return m_bLabelLength; }
        }


        public S3UnicodeMarker()
        {
            m_bFixedLength = 0;
        }

        /// <summary>
        /// Type 61 identifies the unicode marker record, and it is written again in Write.
        /// </summary>
        public S3UnicodeMarker(byte bMarkerType, double dblLatitude, double dblLongitude, float fAltitude, string sLabelString)
            : base(bMarkerType, dblLatitude, dblLongitude, fAltitude, sLabelString)
        {
            m_bFixedLength = 0;
            m_bType = RECORD_TYPE;
        }

        public override void Write(BinaryWriter bw, bool unicodeIsUTF8)
        {
            m_bStartFlag = STARTFLAG;
            m_bType = RECORD_TYPE;
            if(m_sLabelString == null)
                m_sLabelString = string.Empty;
            
            // 26 header bytes plus at most 229 label bytes gives 255, the largest value the byte
            // length field can hold.
            int maxLabelLength = 229;
            
            //Convert the string into the right String Encoding.
            //The labelString data are stored as UTF8 normally. But for older JD M2 displays the String need to be stored as UTF16.

            byte[] labelStringBytes;
            // In UTF8 a label of "ABC" takes 3 bytes plus 1 terminator, so the stored length is 4
            // and m_bLength is 30.
            if (unicodeIsUTF8)
            {
                //The additional trailing 0 (ubyte)uses length of 1 Byte.
                maxLabelLength-=1;
                labelStringBytes = System.Text.Encoding.UTF8.GetBytes(m_sLabelString);
            }
            else
            {
                //The additional trailing zero is 16 Bits. (2 Bytes), and the label keeps an even
                //byte count, so whole code units.
                maxLabelLength-=3;
                labelStringBytes = System.Text.Encoding.Unicode.GetBytes(m_sLabelString);
            }
            if (labelStringBytes.Length > maxLabelLength)
            {
                Array.Resize<byte>(ref labelStringBytes, maxLabelLength);
            }
            //Calculate length dependent on UTF16 or UTF8 encoding and the trailing zero.
            int labelStringLength;
            // An empty label is written with length 0 and no terminator at all.
            if(labelStringBytes.Length==0)
            {
                labelStringLength=0;
            }
            else
            {
                if (unicodeIsUTF8)
                {
                    //The additional trailing 0 (ubyte)uses length of 1 Byte.
                    labelStringLength = (labelStringBytes.Length) + 1;
                }
                else
                {
                    //The additional trailing zero is 16 Bits. (2 Bytes)
                    labelStringLength = (labelStringBytes.Length) + 2;
                }
            }
            // 26 = start flag, length, type, checksum (4) + marker type (1) + latitude (8) +
            // longitude (8) + altitude (4) + label length (1).
            m_bLength = (byte)(26 + labelStringLength);

            // The list is rebuilt on every call so that the checksum covers only this record's
            // bytes.
            m_ChecksumBytes = new List<byte>();

            // The checksum byte is added here as a placeholder. RecalculateChecksum fills it in
            // after all bytes are collected, so this order must stay.
            ToByteList(StartFlag);
            ToByteList(Length);
            ToByteList(m_bType);
            ToByteList(m_bChecksum);

            ToByteList(m_bMarkerType);
            ToByteList(m_dblLatitude);
            ToByteList(m_dblLongitude);
            ToByteList(m_fAltitude);
            ToByteList((byte)labelStringLength);

            if (labelStringLength > 0)
            {
                ToByteList(labelStringBytes);
                //Add trailing zero in case of UTF8 with 8 Bit data or trailing zero when data is stored as 16 Bit.
                if(unicodeIsUTF8)
                {
                    ToByteList((byte)0);
                }
                else
                {
                    ToByteList((ushort)0);
                }                
            }

            RecalculateChecksum();
            bw.Write(m_ChecksumBytes.ToArray());
        }
        public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;
            m_bMarkerType = br.ReadByte();
            m_dblLatitude = br.ReadDouble();
            m_dblLongitude = br.ReadDouble();
            m_fAltitude = br.ReadSingle();
            m_bLabelLength = br.ReadByte();
            // The stored length includes the terminator, so the decoder receives the bytes with
            // the trailing zero(s).
            m_LabelData = br.ReadBytes(m_bLabelLength);
            m_sLabelString = S3Service.UTF8OrUTF16ToString(m_LabelData, m_bLabelLength);
        }
    }

}
