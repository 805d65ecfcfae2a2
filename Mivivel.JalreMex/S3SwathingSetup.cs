/*
 * Reads and formats the swathing-setup record. InitWithData reads, in order, an 11-char job ID, a
 * pattern type byte, a pattern char and the swath width. ToString labels the pattern type through
 * S3Service.PatternTypeName.
 */
using System.IO;

using Mivivel.General;


namespace Mivivel.JalreMex
{
    class S3SwathingSetup : S3Record
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_SWATH_SETUP;
        string m_sJobID;
        byte m_bPatternType;
        char m_chPattern;
        float m_fSwathWidth;

        public S3SwathingSetup()
        {
            m_bFixedLength = 0; // record can have different lengths
        }

        public override bool IsValid()
        {
            // Only the stored lengths 21 and 51 pass, and InitWithData reads the same fields
            // whichever of the two is present.
            return ( m_bLength == 21 || m_bLength == 51 );
        }


        public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            this.m_bType = bType;
            m_sJobID = S3Service.ExtractAsciiZ(br.ReadChars(11));
            m_bPatternType = br.ReadByte();
            m_chPattern      = br.ReadChar();
            m_fSwathWidth = br.ReadSingle();
        }

        public override string ToString()
        {
            return string.Format("{0} [JobID:{1}; PatType:{2} ({3}); Pat:{4}; SwathWidth:{5:0.00} m]",
                base.ToString(),
                m_sJobID, m_bPatternType, S3Service.PatternTypeName(m_bPatternType), m_chPattern, m_fSwathWidth);
        }
    }
}
