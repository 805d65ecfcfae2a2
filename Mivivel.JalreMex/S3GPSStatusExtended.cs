/*
 * Holds an extended GPS status record of eight numeric fields, read in a fixed order and written
 * back in the same order. SetMagic loads a reference set of values. IsMagic builds a fresh
 * instance, applies SetMagic to it and compares the two field by field through IsEqual. ToString
 * marks matching records with a prefix.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace Mivivel.JalreMex
{
    class S3GPSStatusExtended : S3Record
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_GPS_STATUS2;
        #region Properties (8)

        public System.UInt16 BIN1NavMode { get; set; }

        public System.UInt16 AgeOfDifferential { get; set; }

        public Single StdDev { get; set; }

        public System.UInt32 Reserved { get; set; }

        public Single GDOP { get; set; }

        public Single HDOP { get; set; }

        public System.Byte Satellites { get; set; }

        public System.UInt16 ReceivedDGPSStnID { get; set; }

        #endregion Properties

        #region Constructors (1)

        public S3GPSStatusExtended()
        {
            m_bFixedLength = 27;
        }

        #endregion Constructors

        #region Public Methods (4)

        /// <summary>
        /// Reads 23 body bytes: two UInt16, a single, a UInt32, two singles, a byte and a UInt16.
        /// </summary>
        public override void InitWithData(System.Byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;

            this.BIN1NavMode = br.ReadUInt16();
            this.AgeOfDifferential = br.ReadUInt16();
            this.StdDev = br.ReadSingle();
            this.Reserved = br.ReadUInt32();
            this.GDOP = br.ReadSingle();
            this.HDOP = br.ReadSingle();
            this.Satellites = br.ReadByte();
            this.ReceivedDGPSStnID = br.ReadUInt16();
        }

        public void Write(BinaryWriter bw)
        {
            m_ChecksumBytes = new System.Collections.Generic.List<System.Byte>();

            this.ToByteList(this.StartFlag);
            // The fixed length 27 is written as the length byte and the literal 11 as the type
            // byte, whatever type InitWithData received.
            this.ToByteList(this.m_bFixedLength);
            this.ToByteList((byte)11);
            this.ToByteList(m_bChecksum);

            this.ToByteList(this.BIN1NavMode);
            this.ToByteList(this.AgeOfDifferential);
            this.ToByteList(this.StdDev);
            // Reserved is written back as the UInt32 it was read as.
            this.ToByteList(BitConverter.GetBytes(this.Reserved));
            this.ToByteList(this.GDOP);
            this.ToByteList(this.HDOP);
            this.ToByteList(this.Satellites);
            this.ToByteList(this.ReceivedDGPSStnID);

            this.RecalculateChecksum();
            bw.Write(m_ChecksumBytes.ToArray());
        }

        /// <summary>
        /// Compares 't' with this object
        /// </summary>
        /// <returns>true: equal</returns>
        public bool IsEqual(S3GPSStatusExtended t)
        {
            // Floats are compared with ==, so a NaN in either record makes the records unequal; t
            // must not be null.
            return
                  t.BIN1NavMode == this.BIN1NavMode &&
                  t.AgeOfDifferential == this.AgeOfDifferential &&
                  t.StdDev == this.StdDev &&
                  t.Reserved == this.Reserved &&
                  t.GDOP == this.GDOP &&
                  t.HDOP == this.HDOP &&
                  t.Satellites == this.Satellites &&
                  t.ReceivedDGPSStnID == this.ReceivedDGPSStnID;
        }

        /// <summary>
        /// Tests, whether this instance is Magic or not.
        /// </summary>
        public bool IsMagic()
        {
            // A new instance is built on every call, including each call made from ToString.
            S3GPSStatusExtended magic = new S3GPSStatusExtended();
            magic.SetMagic();
            return this.IsEqual(magic);
        }

        /// <summary>
        /// Sets all fields to Magic values.
        /// </summary>
        public void SetMagic()
        {
            this.BIN1NavMode = 0x4;
            this.AgeOfDifferential = 0x5;
            this.StdDev = 0.7367F;
            this.Reserved = 0x0;
            this.GDOP = 0.18589F;
            this.HDOP = 0.20391F;
            this.Satellites = 0xAB;
            this.ReceivedDGPSStnID = 0x3039;
        }

        public override string ToString()
        {
            string Magic = string.Empty;
            if (this.IsMagic())
                Magic = "*MAGIC* ";

            // Satellites is printed in hexadecimal, so a value of 12 shows as 0xC.
            return string.Format("{0} [{1}BIN1NavMode:{2}; AgeOfDiff:{3}; StdDev:{4}; Res:{5}; GDOP:{6}; HDOP:{7}; Sat:0x{8:X}; RecDGPSId:{9}]",
                base.ToString(), Magic, this.BIN1NavMode, this.AgeOfDifferential, this.StdDev, this.Reserved, this.GDOP,
                this.HDOP, this.Satellites, this.ReceivedDGPSStnID);
        }
        #endregion Public Methods
    }
}
