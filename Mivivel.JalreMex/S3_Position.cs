/*
 * Reads position records of an S3 stream in two encodings that share one base class.
 * S3PositionBase holds time, coordinates, altitude, track and a flag byte, whose low three bits
 * carry spray status and whose bit 3 is the area flag. S3Position reads a full record of doubles
 * and floats. S3PositionCompressed reads packed unsigned integers and scales them into the same
 * fields. Both set m_bType and read the payload in InitWithData, whose read order must match the
 * byte layout.
 */
using Mivivel.JalreMex;
using log4net;
using System;
using System.Collections.Generic;
using System.IO;

namespace Mivivel.JalreMex
{
    
    internal unsafe abstract class S3PositionBase : S3Record
    {
        /// <summary>
        /// Protected so that each subclass's constructor and InitWithData fill them, while the base
        /// only exposes them.
        /// </summary>
        protected DateTime m_dtTimeOfPosition;
        protected double m_dblLatitude;
        protected double m_dblLongitude;
        protected double m_dblAltitude;
        protected double m_dblTrack;
        protected byte m_bFlag;

        /// <summary>
        /// Longitude
        /// </summary>
        public double Longitude
        {
            get
            {
                return m_dblLongitude;
            }
        }
        /// <summary>
        /// Latitude
        /// </summary>
        public double Latitude
        {
            get
            {
                return m_dblLatitude;
            }
        }
        /// <summary>
        /// Altitude
        /// </summary>
        public double Altitude
        {
            get
            {
                return m_dblAltitude;
            }
            set
            {
                m_dblAltitude = value;
            }
        }
        /// <summary>
        /// Flag
        /// </summary>
        public byte Flag
        {
            get
            {
                return m_bFlag;
            }
        }

        public DateTime TimeOfPosition
        {

            get
            {
                return m_dtTimeOfPosition;
            }
        }

        public S3PositionBase()
        {

        }

        /// <summary>
        /// Extract Spray status flag from position flag
        /// </summary>
        /// <returns></returns>
        public int ExtractPositionFlagSprayStatus()
        {
            // Masks the low three bits, giving 0 to 7. A flag of 0x1D yields 5.
            return (byte)(m_bFlag & 0x07);
        }

        /// <summary>
        /// Set Spray status flag in position flag
        /// </summary>
        /// <param name="bNewValue"></param>
        public void SetPositionFlagSprayStatus(byte bNewValue)
        {
            // Subtracting the masked bits clears them without touching the upper five bits and
            // cannot underflow. Only the low three bits of bNewValue are then added, so flag 0x1D
            // with new value 0x0A becomes 0x18 + 2 = 0x1A.
            m_bFlag -= (byte)(m_bFlag & 0x07);  // Reset previous value
            m_bFlag += (byte)(bNewValue & 0x07);// Set new value
        }

        /// <summary>
        /// Area map flag is obsolete and should no longer be used
        /// Use the PartfieldID field instead
        /// </summary>
        /// <returns></returns>
        public byte ExtractPositionFlagArea()
        {
            // Returns the masked bit itself, 0 or 8, not 0 or 1.
            return (byte)(m_bFlag & 0x08);
        }

        /// <summary>
        /// S3PositionCompressed has no override and prints through this one, with five decimals and
        /// no speed.
        /// </summary>
        public override string ToString()
        {
            return string.Format("{0} (Tme:{1}; Lat:{2:0.00000}; Long:{3:0.00000}; Alt:{4:0.00}; Trk:{5:0.00}; Flg:{6})",
                    base.ToString(),
                    m_dtTimeOfPosition,
                    Latitude,
                    Longitude,
                    m_dblAltitude,
                    m_dblTrack,
                    Flag);
        }
    }

    internal unsafe class S3Position : S3PositionBase
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_POSITION;
        static ILog log = Mivivel.General.AcLogManager.GetLogger(typeof(S3Position));

        /// <summary>
        /// Stored in m_bFixedLength, and by the full constructor also in m_bLength. InitWithData
        /// itself reads 39 payload bytes.
        /// </summary>
        private const byte FIXED_LENGTH = 43;

        private double m_dblSpeed;
        private double m_dblXTrackDeviation;
        private byte m_bDifferentialAge;

        /// <summary>
        /// Speed
        /// </summary>
        public double Speed
        {
            get
            {
                return m_dblSpeed;
            }
            set
            {
                m_dblSpeed = value;
            }
        }
        /// <summary>
        /// Speed (E6 = km/h * 1000)
        /// </summary>
        public double SpeedE006
        {
            get
            {
                // Computed on each read from Speed. 1000.0f is widened to double before the
                // multiply.
                return m_dblSpeed * 1000.0f;
            }
        }
 #region Class Methods

        /// <summary>
        /// Used before InitWithData. Only the fixed length is set here. InitWithData then fills the
        /// type and payload, not the start flag, length or checksum.
        /// </summary>
        public S3Position()
        {
            m_bFixedLength = FIXED_LENGTH;
        }

        /// <summary>
        /// Builds a record in memory rather than from a stream. Start flag, length and type come
        /// from constants, and the checksum is left at 0.
        /// </summary>
        public S3Position(DateTime dtTimeOfPosition, double dblLatitude, double dblLongitude, double dblAltitude,
                double dblSpeed, double dblTrack, byte bFlag)
        {
            m_bFixedLength = FIXED_LENGTH;
            m_bStartFlag = STARTFLAG;
            m_bLength = FIXED_LENGTH;
            m_bType = RECORD_TYPE;
            m_bChecksum = 0;

            m_dtTimeOfPosition = dtTimeOfPosition;
            m_dblLatitude = dblLatitude;
            m_dblLongitude = dblLongitude;
            m_dblAltitude = dblAltitude;
            m_dblSpeed = dblSpeed;
            m_dblTrack = dblTrack;
            m_bFlag = bFlag;
        }

        public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;

            // Reads in stream order: a 5-byte timestamp shifted by nTimeZoneOffset, two 8-byte
            // doubles, four 4-byte floats widened to double, then two single bytes, little-endian
            // as BinaryReader reads them.
            m_dtTimeOfPosition = S3Service.ExtractTimeStamp(br.ReadBytes(5), nTimeZoneOffset);

            m_dblLatitude = br.ReadDouble();
            m_dblLongitude = br.ReadDouble();
            m_dblAltitude = br.ReadSingle();
            m_dblSpeed = br.ReadSingle();
            m_dblTrack = br.ReadSingle();
            m_dblXTrackDeviation = br.ReadSingle();
            m_bDifferentialAge = br.ReadByte();
            m_bFlag = br.ReadByte();
        }

        public override string ToString()
        {
            return string.Format("{0} (Tme:{1:dd.MM.yyyy HH:mm:ss.fff}; Lat:{2:0.000000}; Long:{3:0.000000}; Alt:{4:0.00}; Spd:{5:0.0}; Trk:{6:0.00}; Flg:{7})",
                    RecordBaseToString(),
                    m_dtTimeOfPosition,
                    Latitude,
                    Longitude,
                    m_dblAltitude,
                    m_dblSpeed,
                    m_dblTrack,
                    Flag);
        }
 #endregion Class Methods
    }

    internal unsafe class S3PositionCompressed : S3PositionBase
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_POSITION_COMPRESSED;
        static ILog log = Mivivel.General.AcLogManager.GetLogger(typeof(S3PositionCompressed));

        /// <summary>
        /// InitWithData reads 18 payload bytes for this record.
        /// </summary>
        private const byte FIXED_LENGTH = 22;

        public S3PositionCompressed()
        {
            m_bFixedLength = FIXED_LENGTH;
        }

        /// <summary>
        /// Same as the full S3Position constructor but without speed, which this record has no
        /// field for.
        /// </summary>
        public S3PositionCompressed(DateTime dtTimeOfPosition, double dblLatitude, double dblLongitude, double dblAltitude,
                double dblTrack, byte bFlag)
        {
            m_bFixedLength = FIXED_LENGTH;
            m_bStartFlag = STARTFLAG;
            m_bLength = m_bFixedLength;
            m_bType = RECORD_TYPE;
            m_bChecksum = 0;

            m_dtTimeOfPosition = dtTimeOfPosition;
            m_dblLatitude = dblLatitude;
            m_dblLongitude = dblLongitude;
            m_dblAltitude = dblAltitude;
            m_dblTrack = dblTrack;
            m_bFlag = bFlag;
        }

        public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;

            m_dtTimeOfPosition = S3Service.ExtractTimeStamp(br.ReadBytes(5), nTimeZoneOffset);

            // Latitude and longitude are unsigned counts of 0.0000001 offset by 210. Raw
            // 2,600,000,000 gives 260 - 210 = 50.0, and the range is -210 to about 219.5.
            m_dblLatitude = br.ReadUInt32();
            m_dblLatitude = (m_dblLatitude * 0.0000001) - 210.0;

            m_dblLongitude = br.ReadUInt32();
            m_dblLongitude = (m_dblLongitude * 0.0000001) - 210.0;

            // Altitude has a resolution of 1/8 and an offset of -2500. Raw 20400 gives 2550 - 2500
            // = 50, and the range is -2500 to 5691.875.
            m_dblAltitude = br.ReadUInt16();
            m_dblAltitude = (m_dblAltitude / 8.0) - 2500.0;

            // Track has a resolution of 1/128. Raw 23040 gives 180, and the top value 65535 gives
            // about 511.99.
            m_dblTrack = br.ReadUInt16();
            m_dblTrack /= 128;

            m_bFlag = br.ReadByte();
        }
    }

    /// <summary>
    /// Holds full and compressed positions together through their shared base type.
    /// </summary>
    internal unsafe class S3PositionList : List<S3PositionBase>
    {
        #region Constructor 

        public S3PositionList()
        {
        }

        #endregion
    }
}
