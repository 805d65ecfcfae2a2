/*
 * Represents a file statistics record: creation and update timestamps, an application version,
 * area totals, machine settings and a latitude/longitude bounding box. InitWithData reads all of
 * these and shifts both timestamps by the stored time-zone offset. The constructor taking a
 * version keeps no values in fields; it builds the outgoing bytes at once, stamps both times with
 * the current time and zero-fills everything after the version. Write only recalculates the
 * checksum over that prepared list and writes it, so field values never reach the output.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;

namespace Mivivel.JalreMex
{
    class S3OutbackFileStatistics : S3Record
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_FILE_STATS;
        const byte FIXED_LENGTH = 120;
        /// <summary>
        /// Width of the version text, used for both reading and writing.
        /// </summary>
        private int m_sApplicationVersionLength = 11;

        #region Fields

        System.DateTime m_dtTimeOfCreation;
        System.DateTime m_dtTimeOfLastUpdate;
        System.String m_sApplicationVersion;

        System.Single m_fMachineArea;
        System.Single m_fOverlapArea;
        System.Single m_fSkipArea;
        System.Single m_fAppliedAreaEST;
        System.Single m_fPerimeterArea;
        System.Single m_fAppliedAreaCALC;

        /// <summary>
        /// Minutes added to both timestamps after reading.
        /// </summary>
        System.Int16 m_snTimeZoneOffset;

        System.Single m_fMachineWidth;
        System.Single m_fIntentionalOverlapOrSkip;
        System.Single m_fAntennaOffset;
        System.Byte m_bUnitsSetting;
        System.Byte m_bPassLineSetting;
        System.Single m_fGridSpacing;
        System.Double m_dblMaxLatitude;
        System.Double m_dblMinLongitute;
        System.Double m_dblMinLatitude;
        System.Double m_dblMaxLongitude;

        #endregion Fields

        #region Properties

        public string ApplicationVersion
        {
            get { return m_sApplicationVersion; }
        }

        public DateTime TimeOfCreation
        {
            get { return m_dtTimeOfCreation; }
        }
        public DateTime TimeOfLastUpdate
        {
            get { return m_dtTimeOfLastUpdate; }
        }

        public float MachineArea // in ha
        {
            get { return m_fMachineArea; }
        }

        public float OverlapArea // in ha
        {
            get { return m_fOverlapArea; }
        }

        public float SkipArea // in ha
        {
            get { return m_fSkipArea; }
        }

        public float PerimeterArea // in ha
        {
            get { return m_fPerimeterArea; }
        }

        public Int16 TimeZoneOffset
        {
            get { return m_snTimeZoneOffset; }
        }

        public float MachineWidth // in meter
        {
            get { return m_fMachineWidth; }
        }

        #endregion

        #region Constructors

        public S3OutbackFileStatistics()
        {
            m_bFixedLength = FIXED_LENGTH;
        }

        public S3OutbackFileStatistics(string sAppVersion)
        {
            m_bFixedLength = FIXED_LENGTH;
            // The bytes are assembled here rather than in Write, which sends this list as it
            // stands.
            m_ChecksumBytes = new System.Collections.Generic.List<System.Byte>();

            m_bStartFlag = STARTFLAG;
            m_bLength = FIXED_LENGTH;
            m_bType = RECORD_TYPE;
            m_bChecksum = 0;

            this.ToByteList(this.StartFlag);
            this.ToByteList(this.Length);
            this.ToByteList(m_bType);
            this.ToByteList(m_bChecksum);

            // The two stamps come from separate DateTime.Now calls, so they can differ slightly.
            byte[] stamp = S3Service.CreateS3TimeStamp(DateTime.Now);
            this.ToByteList(stamp);
            stamp = S3Service.CreateS3TimeStamp(DateTime.Now);
            this.ToByteList(stamp);
            // The version goes into the 11-wide field as ASCII, the width that InitWithData reads.
            this.ToByteList(sAppVersion, this.m_sApplicationVersionLength, true, System.Text.Encoding.ASCII);

            // Counting the version as 11 bytes, 5 + 5 + 11 + 95 gives the 116 body bytes that
            // InitWithData consumes, so every area, setting and bound is written as zero.
            byte[] dummy = new byte[95];
            this.ToByteList(dummy);
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Body order: two 5-byte timestamps, the version, six area singles, 8 skipped bytes, the
        /// Int16 offset, three singles, two setting bytes, the grid single, four bound doubles and
        /// 11 trailing skipped bytes.
        /// </summary>
        public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;
            m_dtTimeOfCreation = S3Service.ExtractTimeStamp(br.ReadBytes(5), 0);
            m_dtTimeOfLastUpdate = S3Service.ExtractTimeStamp(br.ReadBytes(5), 0);
            m_sApplicationVersion = S3Service.ExtractAsciiZ(br.ReadChars(this.m_sApplicationVersionLength));
            m_fMachineArea = br.ReadSingle();
            m_fOverlapArea = br.ReadSingle();
            m_fSkipArea = br.ReadSingle();
            m_fAppliedAreaEST = br.ReadSingle();
            m_fPerimeterArea = br.ReadSingle();
            m_fAppliedAreaCALC = br.ReadSingle();
            // These bytes are read only to advance the stream; their content is discarded.
            byte[] bytTmp = br.ReadBytes(8);
            m_snTimeZoneOffset = br.ReadInt16();
            m_fMachineWidth = br.ReadSingle();
            m_fIntentionalOverlapOrSkip = br.ReadSingle();
            m_fAntennaOffset = br.ReadSingle();
            m_bUnitsSetting = br.ReadByte();
            m_bPassLineSetting = br.ReadByte();
            m_fGridSpacing = br.ReadSingle();
            m_dblMaxLatitude = br.ReadDouble();
            // The bounds arrive in max-lat, min-long, min-lat, max-long order.
            m_dblMinLongitute = br.ReadDouble();
            m_dblMinLatitude = br.ReadDouble();
            m_dblMaxLongitude = br.ReadDouble();
            bytTmp = br.ReadBytes(11);

            // With an offset of 60, a creation time of 10:00 becomes 11:00; a negative offset
            // moves both times back; zero leaves them unchanged.
            if (0 != m_snTimeZoneOffset)
            {
                m_dtTimeOfCreation = m_dtTimeOfCreation.AddMinutes((double)m_snTimeZoneOffset);
                m_dtTimeOfLastUpdate = m_dtTimeOfLastUpdate.AddMinutes((double)m_snTimeZoneOffset);
            }
        }

        /// <summary>
        /// Works only on bytes already in m_ChecksumBytes, as prepared by the version constructor.
        /// </summary>
        public void Write(BinaryWriter bw)
        {
            this.RecalculateChecksum();
            bw.Write(m_ChecksumBytes.ToArray());
        }

        /// <summary>
        /// produces an overview of instance's content.
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // Zero-valued areas, widths, spacing and bounds are left out of the text; the
            // time-zone offset and both settings are always printed.
            StringBuilder sb = new StringBuilder(base.ToString() + " [");

            sb.AppendFormat("Creat:{0}; LastUpd:{1}; ",
                this.m_dtTimeOfCreation, this.m_dtTimeOfLastUpdate);

            if (!string.IsNullOrEmpty(m_sApplicationVersion))
                sb.Append("AppVer:" + this.m_sApplicationVersion + "; ");

            if (0 != m_fMachineArea)
                sb.AppendFormat("MachArea:{0:0.0000} ha; ", this.m_fMachineArea);

            if (0 != m_fOverlapArea)
                sb.AppendFormat("OvrlpArea:{0:0.0000} ha; ", this.m_fOverlapArea);

            if (0 != m_fSkipArea)
                sb.AppendFormat("SkipArea:{0:0.0000} ha; ", this.m_fSkipArea);

            if (0 != m_fAppliedAreaEST)
                sb.AppendFormat("AppliedAreaEST:{0:0.0000} ha; ", this.m_fAppliedAreaEST);

            if (0 != m_fPerimeterArea)
                sb.AppendFormat("PeriArea:{0:0.0000} ha; ", this.m_fPerimeterArea);

            if (0 != m_fAppliedAreaCALC)
                sb.AppendFormat("AppliedAreaCALC:{0:0.0000} ha; ", this.m_fAppliedAreaCALC);

            sb.Append("TmeZoneOffs:" + this.m_snTimeZoneOffset + "; ");

            if (0 != m_fMachineWidth)
                sb.AppendFormat("MachWidth:{0:0.00}; ", this.m_fMachineWidth);

            if (0 != m_fIntentionalOverlapOrSkip)
                sb.AppendFormat("IntentionalOverlapOrSkip:{0:0.0000} ha; ", this.m_fIntentionalOverlapOrSkip);

            if (0 != m_fAntennaOffset)
                sb.AppendFormat("AntennaOffset:{0:0.00}; ", this.m_fAntennaOffset);

            sb.Append("UnitsSett:" + this.m_bUnitsSetting + "; ");
            sb.Append("PassLineSett:" + this.m_bPassLineSetting + "; ");

            if (0 != m_fGridSpacing)
                sb.AppendFormat("GridSpacing:{0:0.00}; ", this.m_fGridSpacing);

            if (0 != m_dblMaxLatitude)
                sb.AppendFormat("MaxLat:{0:0.00000}; ", this.m_dblMaxLatitude);

            if (0 != m_dblMinLongitute)
                sb.AppendFormat("MinLong:{0:0.00000}; ", this.m_dblMinLongitute);

            if (0 != m_dblMinLatitude)
                sb.AppendFormat("MinLat:{0:0.00000}; ", this.m_dblMinLatitude);

            if (0 != m_dblMaxLongitude)
                sb.AppendFormat("MaxLong:{0:0.00000}; ", this.m_dblMaxLongitude);

            sb.Append("]");

            return sb.ToString();
        }

        #endregion Public Methods
    }}
