/*
 * Represents a job information record made of fixed-width text fields: a job ID and two dates, six
 * identification fields such as farm, field and crop, and four weather fields. InitWithData reads
 * each field at its constant width. The full constructor instead builds the outgoing byte list at
 * once, leaving job ID, dates and weather empty, and picks the encoding of the other fields from
 * bIsS3. Write recalculates the checksum over that list and sends it. The FieldID setter replaces
 * the list with one built by a new instance.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;

namespace Mivivel.JalreMex
{
    class S3OutbackJobInfo : S3Record
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_OUTBACK_JOB_INFO;
        /// <summary>
        /// Field widths shared by InitWithData and the full constructor; their sum plus 4 becomes
        /// the length byte.
        /// </summary>
        const int JOBID_LENGTH = 5;
        const int DATESTARTED_LENGTH = 15;
        const int DATELASTUPDATED_LENGTH = 15;
        const int FARMID_LENGTH = 25;
        const int FIELDID_LENGTH = 25;
        const int OPERATORID_LENGTH = 25;
        const int MACHINEID_LENGTH = 25;
        const int OPERATION_LENGTH = 25;
        const int CROP_LENGTH = 25;
        const int WINDSPEED_LENGTH = 10;
        const int WINDDIRECTION_LENGTH = 4;
        const int TEMPERATURE_LENGTH = 9;
        const int HUMIDITY_LENGTH = 6;

        #region Fields

        System.String m_sJobID;
        System.String m_sDateStarted;
        System.String m_sDateLastUpdated;
        System.String m_sFarmID;
        System.String m_sFieldID;
        System.String m_sOperatorID;
        System.String m_sMachineID;
        System.String m_sOperation;
        System.String m_sCrop;
        System.String m_sWindSpeed;
        System.String m_sWindDirection;
        System.String m_sTemperature;
        System.String m_sHumidity;
        /// <summary>
        /// Chooses the encoding used whenever bytes are built; the default constructor leaves it
        /// false.
        /// </summary>
        bool m_bIsS3;

        #endregion Fields

        #region Properties (9)

        public string JobId
        {
            get { return m_sJobID; }
        }

        public string DateStarted
        {
            get { return m_sDateStarted; }
        }

        public string DateLastUpdated
        {
            get { return m_sDateLastUpdated; }
        }

        public string FarmID
        {
            get { return m_sFarmID; }
        }

        /// <summary>
        /// The rebuilt bytes come from the constructor, so job ID, both dates and the weather
        /// fields are written empty afterwards, even when InitWithData had read them. A
        /// default-constructed instance rebuilds with UTF-8 because m_bIsS3 is false.
        /// </summary>
        public string FieldID
        {
            get { return m_sFieldID; }
            // The bytes that Write sends are built again with the new field ID.
            set { m_sFieldID = value; m_ChecksumBytes = new S3OutbackJobInfo(m_bIsS3, m_sFarmID, value, m_sOperatorID, m_sMachineID, m_sOperation, m_sCrop).m_ChecksumBytes; }
        }

		public string OperatorID
		{
			get { return m_sOperatorID; }
		}

		public string MachineID
		{
			get { return m_sMachineID; }
		}

		public string Operation
		{
			get { return m_sOperation; }
		}

		public string Crop
		{
			get { return m_sCrop; }
		}

        #endregion Properties

        #region Constructors (2)

        public S3OutbackJobInfo()
        {
            m_bFixedLength = 0;
        }

        public S3OutbackJobInfo(bool bIsS3, string sFarmID, string sFieldID, string sOperatorID, string sMachineID, string sOperation, string sCrop)
        {
            m_bFixedLength = 0;// Obviously this record has a fixed length in case of S3 file. Nevertheless we don't want to distinguish between S3 and UTF8.
            m_bIsS3 = bIsS3;

            m_ChecksumBytes = new System.Collections.Generic.List<System.Byte>();

            m_bStartFlag = STARTFLAG;
            // 4 + 5 + 15 + 15 + 6 × 25 + 10 + 4 + 9 + 6 = 218, which is 0xDA, one of the two
            // lengths IsValid accepts.
            m_bLength = (System.Byte)(4 + JOBID_LENGTH + DATESTARTED_LENGTH + DATELASTUPDATED_LENGTH +
                FARMID_LENGTH + FIELDID_LENGTH + OPERATORID_LENGTH + MACHINEID_LENGTH + OPERATION_LENGTH + CROP_LENGTH +
                WINDSPEED_LENGTH + WINDDIRECTION_LENGTH + TEMPERATURE_LENGTH + HUMIDITY_LENGTH);
            m_bType = RECORD_TYPE;
            m_bChecksum = 0;

            m_sFarmID = sFarmID;
            m_sFieldID = sFieldID;
            m_sOperatorID = sOperatorID;
            m_sMachineID = sMachineID;
            m_sOperation = sOperation;
            m_sCrop = sCrop;

			// Job ID, dates and weather start empty; no parameter sets them.
			m_sJobID = string.Empty;
            m_sDateStarted = string.Empty;
            m_sDateLastUpdated = string.Empty;

            m_sWindSpeed = string.Empty;
			m_sWindDirection = string.Empty;
			m_sTemperature = string.Empty;
			m_sHumidity = string.Empty;

            this.ToByteList(this.StartFlag);
            this.ToByteList(this.Length);
            this.ToByteList(m_bType);
            this.ToByteList(m_bChecksum);

            // Job ID and dates always use Encoding.Default, independent of bIsS3.
            this.ToByteList(m_sJobID, JOBID_LENGTH, true, System.Text.Encoding.Default);
            this.ToByteList(m_sDateStarted, DATESTARTED_LENGTH, true, System.Text.Encoding.Default);
            this.ToByteList(m_sDateLastUpdated, DATELASTUPDATED_LENGTH, true, System.Text.Encoding.Default);

            // With bIsS3 the remaining fields use Encoding.Default, otherwise UTF-8, where one
            // character can take several bytes of its fixed width.
            System.Text.Encoding enc = bIsS3 ? System.Text.Encoding.Default : System.Text.Encoding.UTF8;

            //if S3 file -> 250 - ALL ELSE! if UTF-8, that bytes per character are counted.
            this.ToByteList(m_sFarmID, FARMID_LENGTH, true, enc);
            this.ToByteList(m_sFieldID, FIELDID_LENGTH, true, enc);
            this.ToByteList(m_sOperatorID, OPERATORID_LENGTH, true, enc);
            this.ToByteList(m_sMachineID, MACHINEID_LENGTH, true, enc);
            this.ToByteList(m_sOperation, OPERATION_LENGTH, true, enc);
            this.ToByteList(m_sCrop, CROP_LENGTH, true, enc);

			this.ToByteList(m_sWindSpeed, WINDSPEED_LENGTH, true, enc);
			this.ToByteList(m_sWindDirection, WINDDIRECTION_LENGTH, true, enc);
			this.ToByteList(m_sTemperature, TEMPERATURE_LENGTH, true, enc);
			this.ToByteList(m_sHumidity, HUMIDITY_LENGTH, true, enc);
        }

        #endregion Constructors

        #region IS3Record Members

        /// <summary>
        /// Accepts only the length bytes 0xDA (218, the sum the full constructor computes) and
        /// 0xE8; any other length fails.
        /// </summary>
        public override bool IsValid()
        {
            return ((m_bLength == 0xDA) || (m_bLength == 0xE8));
        }

        public override void InitWithData(System.Byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;

            // The first three fields are read as chars and cut by ExtractAsciiZ. The rest are read
            // as raw bytes of fixed width and decoded by UTF8OrUTF16ToString, which is given that
            // width.
            m_sJobID = S3Service.ExtractAsciiZ(br.ReadChars(JOBID_LENGTH));
            m_sDateStarted = S3Service.ExtractAsciiZ(br.ReadChars(DATESTARTED_LENGTH));
            m_sDateLastUpdated = S3Service.ExtractAsciiZ(br.ReadChars(DATELASTUPDATED_LENGTH));

            //content of following fields is utf-8 or byte[] converted to a string
            m_sFarmID = S3Service.UTF8OrUTF16ToString(br.ReadBytes(FARMID_LENGTH), FARMID_LENGTH);
            m_sFieldID = S3Service.UTF8OrUTF16ToString(br.ReadBytes(FIELDID_LENGTH), FIELDID_LENGTH);
            m_sOperatorID = S3Service.UTF8OrUTF16ToString(br.ReadBytes(OPERATORID_LENGTH), OPERATORID_LENGTH);
            m_sMachineID = S3Service.UTF8OrUTF16ToString(br.ReadBytes(MACHINEID_LENGTH), MACHINEID_LENGTH);
            m_sOperation = S3Service.UTF8OrUTF16ToString(br.ReadBytes(OPERATION_LENGTH), OPERATION_LENGTH);
            m_sCrop = S3Service.UTF8OrUTF16ToString(br.ReadBytes(CROP_LENGTH), CROP_LENGTH);

            // Weather fields are read from the stream, although the full constructor writes them
            // empty.
            m_sWindSpeed = S3Service.UTF8OrUTF16ToString(br.ReadBytes(WINDSPEED_LENGTH), WINDSPEED_LENGTH);
            m_sWindDirection = S3Service.UTF8OrUTF16ToString(br.ReadBytes(WINDDIRECTION_LENGTH), WINDDIRECTION_LENGTH);
            m_sTemperature = S3Service.UTF8OrUTF16ToString(br.ReadBytes(TEMPERATURE_LENGTH), TEMPERATURE_LENGTH);
            m_sHumidity = S3Service.UTF8OrUTF16ToString(br.ReadBytes(HUMIDITY_LENGTH), HUMIDITY_LENGTH);
        }

        public void Write(BinaryWriter bw)
        {
            // Like the statistics record, Write relies on bytes built in the full constructor, or
            // again by the FieldID setter.
            this.RecalculateChecksum();
            bw.Write(m_ChecksumBytes.ToArray());
        }

        #endregion

        #region Public Methods

        public override string ToString()
        {
            // Empty identification and weather fields are left out; job ID and both dates are
            // always printed.
            StringBuilder sb = new StringBuilder(base.ToString() + " [");

            sb.AppendFormat("JobID:{0}; Started:{1}; LastUpd: {2}; ",
                this.m_sJobID, this.DateStarted, this.DateLastUpdated);

            if (m_sFarmID.Length > 0)
                sb.Append("FarmID:" + this.m_sFarmID + "; ");

            if (m_sFieldID.Length > 0)
                sb.Append("FieldID:" + this.m_sFieldID + "; ");

            if (m_sOperatorID.Length > 0)
                sb.Append("OperID:" + this.m_sOperatorID + "; ");

            if (m_sMachineID.Length > 0)
                sb.Append("MachID:" + this.m_sMachineID + "; ");

            if (m_sOperation.Length > 0)
                sb.Append("Operation:" + this.m_sOperation + "; ");

            if (m_sWindSpeed.Length > 0)
                sb.Append("WndSpd:" + this.m_sWindSpeed + "; ");

            if (m_sWindDirection.Length > 0)
                sb.Append("WndDir:" + this.m_sWindDirection + "; ");

            if (m_sTemperature.Length > 0)
                sb.Append("Temp:" + this.m_sTemperature + "; ");

            if (m_sHumidity.Length > 0)
                sb.Append("Hum:" + this.m_sHumidity + "; ");

            sb.Append("]");

            return sb.ToString();
        }

        #endregion Public Methods
    }
}
