/*
 * Parses a product-load record from a binary stream into a channel number, a sequence number and a
 * list of product segments, and formats them as text. InitWithData fills every field. ToString
 * needs the list that InitWithData creates.
 */
using System.Collections.Generic;
using System.IO;

namespace Mivivel.JalreMex
{
    internal unsafe class S3ProductLoad : S3Record
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_PRODUCT_LOAD;
        protected struct SegmentDefinition
        {
            public double dblSplitPosition;
            public string sProductGUID;
            public string sProductName;
            public string sProductColor;

            public override string ToString()
            {
                return string.Format("Pos: {0}; GUID: {1}; Name: {2}; Color: {3}",
                        dblSplitPosition,
                        sProductGUID,
                        sProductName,
                        sProductColor);
            }
        }

        private const byte FIXED_LENGTH = 213;
        protected byte m_bChannelNumber;
        protected byte m_bSequenceNumber;
        protected int m_nNumberOfSegments;

        protected List<SegmentDefinition> m_Segments;

        public S3ProductLoad()
        {
            m_bFixedLength = FIXED_LENGTH;
        }

        /// <summary>
        /// Reads channel, sequence and segment count, then one 103-byte block per segment: 8-byte
        /// split position, then GUID, name and colour as 37, 50 and 8 fixed chars cut at the first
        /// zero. A count of zero gives an empty list.
        /// </summary>
        public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;

            m_bChannelNumber = br.ReadByte();
            m_bSequenceNumber = br.ReadByte();
            // The count is a single byte, so a record holds at most 255 segments.
            m_nNumberOfSegments = br.ReadByte();
            m_Segments = new List<SegmentDefinition>();

            // The loop is 1-based but still runs exactly m_nNumberOfSegments times.
            for (int i = 1; i <= m_nNumberOfSegments; i++)
            {
                SegmentDefinition segment = new SegmentDefinition();
                segment.dblSplitPosition = br.ReadDouble();
                // ReadChars counts characters, so the fixed field widths match byte widths only
                // when the reader's encoding uses one byte per character.
                segment.sProductGUID = S3Service.ExtractAsciiZ(br.ReadChars(37));
                segment.sProductName = S3Service.ExtractAsciiZ(br.ReadChars(50));
                segment.sProductColor = S3Service.ExtractAsciiZ(br.ReadChars(8));
                m_Segments.Add(segment);
            }
        }

        public override string ToString()
        {
            string s = "";

            // Each segment is wrapped in parentheses and appended, e.g. two segments give "(Pos:
            // …)(Pos: …)". An empty list leaves s empty.
            m_Segments.ForEach(delegate (SegmentDefinition seg) { s += "(" + seg.ToString() + ")"; });

            return string.Format("{0} (NumSegments: {1}; {2})",
                    base.ToString(),
                    m_nNumberOfSegments,
                    s);
        }
    }
}
