/*
 * Reads the hardware record as four 11-char fields (system, CPU, GPS and differential receiver
 * type), each trimmed by S3Service.ExtractAsciiZ. ToString joins them after the base record text.
 */
using System.IO;

using Mivivel.General;


namespace Mivivel.JalreMex
{
    class S3SystemHardware : S3Record
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_HARDWARE;
        string m_sSystemType;
        string m_sCpuType;
        string m_sGpsType;
        string m_sDifferentialReceiverType;
        
        public S3SystemHardware()
        {
            // A fixed length, unlike the 0 that S3SwathingSetup sets for a varying one; the four
            // fields InitWithData reads take 44 chars.
            m_bFixedLength = 48;
        }

        public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            this.m_bType = bType;
            m_sSystemType = S3Service.ExtractAsciiZ(br.ReadChars(11));
            m_sCpuType = S3Service.ExtractAsciiZ(br.ReadChars(11));
            m_sGpsType = S3Service.ExtractAsciiZ(br.ReadChars(11));
            m_sDifferentialReceiverType = S3Service.ExtractAsciiZ(br.ReadChars(11));
        }

        public override string ToString()
        {
            return string.Format("{0} [Sys:{1}; CPU:{2}; GPS:{3}; DiffRcvr:{4}]",
                base.ToString(),
                m_sSystemType, m_sCpuType, m_sGpsType, m_sDifferentialReceiverType);
        }
    }
}
