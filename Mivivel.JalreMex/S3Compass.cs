/*
 * Reads and writes a compass record whose body is a single-precision heading. InitWithData keeps
 * the type it is given, but Write always emits the literal length 8 and type byte 40 after the
 * start flag, then the heading and the recalculated checksum.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace Mivivel.JalreMex
{
    class S3Compass : S3Record
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_COMPASS;
        #region Properties (1)

        public Single CompassHeading { get; set; }

        #endregion Properties

        #region Constructors (1)

        public S3Compass()
        {
            // Matches the literal length byte that Write emits.
            m_bFixedLength = 8;
        }

        #endregion Constructors

        #region Public Methods (3)

        public override void InitWithData(System.Byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            this.m_bType = bType;
            this.CompassHeading = br.ReadSingle();
        }

        public void Write(BinaryWriter bw)
        {
            m_ChecksumBytes = new System.Collections.Generic.List<System.Byte>();

            this.ToByteList(this.StartFlag);
            this.ToByteList((byte)8);
            this.ToByteList((byte)40);
            this.ToByteList(m_bChecksum);

            this.ToByteList(this.CompassHeading);

            this.RecalculateChecksum();
            bw.Write(m_ChecksumBytes.ToArray());
        }

        public override string ToString()
        {
            return string.Format("{0} [CompassHeading:{1}]", base.ToString(), this.CompassHeading);
        }

        #endregion Public Methods
    }
}
