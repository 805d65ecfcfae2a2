/*
 * Reads and writes a job filter record: a client ID in a 25-wide field, followed by six doubles
 * for minimum and maximum latitude, longitude and altitude. Both constructors fill the six doubles
 * with NaN. Only InitWithData replaces them, so a record built from a client ID writes NaN bounds.
 * Write rebuilds the byte list from the fields on each call and sends it with the recalculated
 * checksum.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using Mivivel.General;
using log4net;

namespace Mivivel.JalreMex
{
	/// <summary>
	/// Nach aktueller Dokumentation sollte ein S3JobFilter-Satz am Anfang einer jeden .dat-Datei
	/// stehen, allerdings ist an den vorhanden Output-Files zu erkennen, dass dies nicht der Fall ist.
	/// Daher wird der S3JobFilter-Satz als Member im S3FileWriter notwendig.
	/// </summary>
    class S3JobFilter : S3Record
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_FILTER;
        /// <summary>
        /// 0x4D is 77, the length byte set by the full constructor.
        /// </summary>
        const byte FIXED_LENGTH = 0x4D;
        const int CLIENTID_LENGTH = 0x19;

        #region Fields (7)

		string m_sClientID;
        double m_dblMinimumLatitude;
        double m_dblMinimumLongitude;
        double m_dblMinimumAltitude;
        double m_dblMaximumLatitude;
        double m_dblMaximumLongitude;
        double m_dblMaximumAltitude;

        private static ILog log = AcLogManager.GetLogger(typeof(S3JobFilter));

        #endregion Fields

        #region Properties (1)

		public string ClientId
		{
			get { return m_sClientID; }
		}

        #endregion Properties

        #region Constructors (2)

        public S3JobFilter()
        {
            m_bFixedLength = FIXED_LENGTH;
            m_SetDoubleMembersToNan();
        }

        public S3JobFilter(string sClientID)
        {
            m_bFixedLength = FIXED_LENGTH;

            m_bStartFlag = STARTFLAG;
            m_bLength = FIXED_LENGTH;
            m_bType = RECORD_TYPE;
            m_bChecksum = 0;

            m_SetDoubleMembersToNan();

			// A null or empty client ID is logged as an error and replaced by the current local
			// short date, a space and the short time, so the stored ID is not empty.
			if (string.IsNullOrEmpty(sClientID))
			{
				log.Error("Argument sClientID is null or empty!");
				DateTime dt = DateTime.Now;
				sClientID = dt.ToShortDateString() +" "+ DateTime.Now.ToShortTimeString();
			}
			m_sClientID = sClientID;
        }

        #endregion Constructors

        #region IS3Record Members

        public override void InitWithData(System.Byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;
            // The 25 characters are read as chars and passed to ExtractAsciiZ. The doubles follow
            // in min-lat, min-long, min-alt, max-lat, max-long, max-alt order, the same order
            // Write uses.
            m_sClientID = S3Service.ExtractAsciiZ(br.ReadChars(S3JobFilter.CLIENTID_LENGTH));
            m_dblMinimumLatitude = br.ReadDouble();
            m_dblMinimumLongitude = br.ReadDouble();
            m_dblMinimumAltitude = br.ReadDouble();
            m_dblMaximumLatitude = br.ReadDouble();
            m_dblMaximumLongitude = br.ReadDouble();
            m_dblMaximumAltitude = br.ReadDouble();
        }

        public void Write(BinaryWriter bw)
        {
            m_ChecksumBytes = new System.Collections.Generic.List<System.Byte>();

            this.ToByteList(this.StartFlag);
            this.ToByteList(this.Length);
            this.ToByteList(m_bType);
            this.ToByteList(m_bChecksum);

            // The client ID goes into the same 25-wide field that InitWithData reads, encoded as
            // UTF-8.
            this.ToByteList(m_sClientID, S3JobFilter.CLIENTID_LENGTH, true, System.Text.Encoding.UTF8);
            this.ToByteList(m_dblMinimumLatitude);
            this.ToByteList(m_dblMinimumLongitude);
            this.ToByteList(m_dblMinimumAltitude);
            this.ToByteList(m_dblMaximumLatitude);
            this.ToByteList(m_dblMaximumLongitude);
            this.ToByteList(m_dblMaximumAltitude);
            this.RecalculateChecksum();
            bw.Write(m_ChecksumBytes.ToArray());
        }

        #endregion

        #region Public Methods (1)

        public override string ToString()
        {
            return string.Format("{0} (Clnt:{1}; MinLat:{2:0.00000}; MinLong:{3:0.00000}; MinAlt:{4:0.00}; MaxLat:{5:0.00000}; MaxLong:{6:0.00000}; MaxAlt:{7:0.00})",
                base.ToString(), this.m_sClientID, this.m_dblMinimumLatitude, this.m_dblMinimumLongitude, this.m_dblMinimumAltitude,
                this.m_dblMaximumLatitude, this.m_dblMaximumLongitude, this.m_dblMaximumAltitude);
        }

		#endregion Public Methods

		#region Private Methods (1)

		/// <summary>
        /// Methode, die alle S3JobFilter-Float-Member auf double.NaN setzt.
        /// </summary>
        private void m_SetDoubleMembersToNan()
        {
            // NaN marks a bound that was never read, and ToString prints it as NaN.
            m_dblMinimumLatitude = System.Double.NaN;
            m_dblMinimumLongitude = System.Double.NaN;
            m_dblMinimumAltitude = System.Double.NaN;
            m_dblMaximumLatitude = System.Double.NaN;
            m_dblMaximumLongitude = System.Double.NaN;
            m_dblMaximumAltitude = System.Double.NaN;
        }

        #endregion Private Methods
    }
}
