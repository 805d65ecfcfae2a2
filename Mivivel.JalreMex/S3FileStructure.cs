/*
 * Reads a binary record file whose text header starts with "AS", and defines several of the record
 * types it may contain. S3FileHandler.ReadFromS3File checks the header, then loops over raw
 * records, turns each into a typed S3Record through S3RecordBase.CreateRecord, drops damaged
 * records or skips past garbage bytes, and sorts good records into markers, positions, contour
 * records, statistics and a catch-all list. The timezone offset taken from a statistics record is
 * passed to every later CreateRecord call, so record order in the file matters. Each record class
 * reads its own payload in InitWithData once the shared header has been consumed, and some classes
 * also build a header-first byte buffer for writing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Mivivel.General;
using log4net;

namespace Mivivel.JalreMex
{
    #region S3FileHandler

    /// <summary>
    /// Holds the result of parsing one file. The lists are created once in the constructor and
    /// never cleared, so a second ReadFromS3File call on the same instance appends to them and
    /// keeps the earlier timezone offset.
    /// </summary>
    internal class S3FileHandler
    {
        private string m_sFileName;
        private string m_sVersion;
        /// <summary>
        /// Stays 0 until a statistics record is processed. Every record read after that point is
        /// created with this offset.
        /// </summary>
        private int m_nTimeZoneOffset;
        private S3RecordList m_records;
        private S3MarkerList m_FieldBoundaryRecords;
        private S3MarkerList m_ReferenceLineRecords;
        private S3ContourRecordList m_ContourLineRecords;
        private S3MarkerList m_OtherMarker;
        private S3PositionList m_Positions;
        /// <summary>
        /// Set only by uncompressed positions with a speed above zero. Compressed positions never
        /// change it.
        /// </summary>
        private bool m_bHasSpeed;
        /// <summary>
        /// Receives every good record not routed to another list, including job notes records. The
        /// client/farm/field GUID record is not added here or anywhere else.
        /// </summary>
        private List<S3Record> m_RemainingRecords;
        /// <summary>
        /// Null until the first notes record with text is read. Later notes are appended in file
        /// order with no separator.
        /// </summary>
        private string m_sJobNotes;

        private static ILog log = AcLogManager.GetLogger(typeof(S3FileHandler));

        public string FileName
        {
            get { return m_sFileName; }
        }

        public string Version
        {
            get { return m_sVersion; }
        }

        public bool HasSpeed
        {
            get { return m_bHasSpeed; }
        }

        public string JobNotes
        {
            get { return m_sJobNotes; }
        }

        public S3RecordList Records
        {
            get { return m_records; }
        }

        public List<S3Record> RemainingRecords
        {
            get { return m_RemainingRecords; }
        }

        public S3PositionList Positions
        {
            get { return m_Positions; }
        }

        public S3MarkerList ReferenceLineMarker
        {
            get { return m_ReferenceLineRecords; }
        }

        public S3ContourRecordList ContourLineRecords
        {
            get { return m_ContourLineRecords; }
        }

        public S3MarkerList OtherMarker
        {
            get { return m_OtherMarker; }
        }

        public S3MarkerList FieldBoundaryMarker
        {
            get { return m_FieldBoundaryRecords; }
        }

        /// <summary>
        /// All list fields get empty instances here and are never reassigned, so the list
        /// properties are non-null even before a file is read. Version and JobNotes stay null until
        /// a file supplies them.
        /// </summary>
        public S3FileHandler()
        {
            m_records = new S3RecordList();
            m_FieldBoundaryRecords = new S3MarkerList();
            m_ReferenceLineRecords = new S3MarkerList();
            m_ContourLineRecords = new S3ContourRecordList();
            m_OtherMarker = new S3MarkerList();
            m_Positions = new S3PositionList();
            m_RemainingRecords = new List<S3Record>();
        }

        /// <summary>
        /// Checks if an file is an S3 file and extracts these records and positions
        /// </summary>
        /// <param name="sFileName"></param>
        public void ReadFromS3File(string sFileName, string sADatasetGUID, bool bIgnoreTemIntroIfDatasetMatches)
        {

            // Counts unlabeled markers that fall into the "other" group during this call only.
            // When a client/farm/field GUID record's ClientGUID equals sADatasetGUID and
            // bIgnoreTemIntroIfDatasetMatches is true, ignoringTemIntro drops markers, positions
            // and contour records until the next log-type record.
            int nMarkerNumber = 0;
            bool ignoringTemIntro = false;

            // Stored before the file is opened, so FileName is set even if opening fails.
            m_sFileName = sFileName;

            BinaryReader br = null;
            try
            {
                log.Info(string.Format("----- {0} Processing file {1} -----", DateTime.Now, Path.GetFileName(sFileName))); 
                // FileShare.ReadWrite lets the file be opened while another process still has it
                // open for writing.
                br = new BinaryReader(new FileStream(m_sFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite));

                //Version aus 1. Record lesen. Dieser ist nicht vom Type S3 Record aber ein String
                string sText = ReadString(ref br, 64);
                // The header is read as characters up to the first NUL or 64 characters. For
                // example "AS12" gives version "12". Any other start throws a FormatException,
                // which reaches the caller without being logged.
                if (sText.StartsWith("AS"))
                {
                    m_sVersion = sText.Substring(2);
                }
                else
                {
                    throw new FormatException("Not an Outback AirStar file!");
                }

                // Each pass either consumes one record or moves the stream to the next start flag,
                // so the loop ends when the stream is exhausted.
                while (br.BaseStream.Position < br.BaseStream.Length)
                {
                    bool isValidChecksum = false;
                    bool foundStartFlag = false;
                    bool isValidLength = false;

                    // read raw record
                    byte checksum = 0;
                    S3RecordBase rawRecord = new S3RecordBase();
                    S3Record rec = null;
                    long recordStart = br.BaseStream.Position;
                    // A false result makes the record unusable without running the other checks.
                    bool isValidRecord = rawRecord.Read(ref br);
                    if (isValidRecord)
                    {
                        checksum = rawRecord.CalculateChecksumFromReadBuffer();
                        if (checksum == rawRecord.Checksum)
                        {
                            isValidChecksum = true;
                        }

                        // A start flag right after the record suggests its length was read
                        // correctly. A negative value, which marks end of stream, counts the same,
                        // so the last record in the file gets this credit.
                        int nextByte = br.BaseStream.PeekByte();
                        if (nextByte < 0 || nextByte == S3RecordBase.STARTFLAG)
                        {
                            foundStartFlag = true;
                        }

                        // get real record
                        rec = rawRecord.CreateRecord(m_nTimeZoneOffset);
                        
                        // A null result from CreateRecord marks the record unusable.
                        if (rec == null)
                        {
                            isValidRecord = false;
                        }
                        else
                        {
                            // A fixed length of 0 marks variable-length types such as S3Marker, so
                            // their stored length is always accepted.
                            if (rec.FixedLength == 0)
                            {
                                isValidLength = true;
                            }
                            else
                            {
                                isValidLength = rawRecord.Length == rec.FixedLength;
                            }

                            // validate records
                            if (!isValidChecksum && !foundStartFlag && !isValidLength)
                            {
                                // The record is dropped only when all three checks fail. For
                                // example, a wrong checksum followed by a start flag still keeps
                                // the record.
                                isValidRecord = false;
                            }
                        }
                    }

                    // validate record
                    if (isValidRecord && !rec.IsValid())
                    {
                        // The stream position logged here is the end of the bad record, not its
                        // start.
                        log.Error(string.Format("Encountered invalid record at position {0}: {1}", br.BaseStream.Position, rec.ToString()));
                        isValidRecord = false;
                    }

                    // record unusable - skip bytes until next start flag
                    if (!isValidRecord && !foundStartFlag)
                    {
                        // Resynchronising happens only when no start flag follows. If one does
                        // follow, the stream already sits on it and the bad record is simply
                        // dropped. Scanning restarts one byte past the failed record's start. For
                        // example, a record at 1000 fails, bytes 1001 to 1004 are not the flag,
                        // and byte 1005 is: 4 bytes are skipped and the stream is left at 1005.
                        long bytesSkipped = 0;
                        // skip byte that caused error
                        br.BaseStream.Seek((recordStart + 1), SeekOrigin.Begin);
                        // read until start of next record
                        int nextByte;
                        while (br.BaseStream.TryReadByte(out nextByte))
                        {
                            if (nextByte == S3RecordBase.STARTFLAG)
                            {
                                // Steps back so the next Read begins on the start flag itself.
                                br.BaseStream.Seek(-1, SeekOrigin.Current);
                                break;
                            }
                            bytesSkipped++;
                        }
                        sText = string.Format("{0} bytes of garbage skipped from {1} to {2}.", bytesSkipped, recordStart, br.BaseStream.Position);
                        log.Warn(sText);
                    }

                    // process record
                    if (isValidRecord)
                    {
                        // The skipping mode ends on the first log-type record. This check runs
                        // before dispatch, so that record is itself processed normally.
                        if (ignoringTemIntro)
                        {
                            if (S3Service.IsLogRecord(rawRecord.RecordType))
                                ignoringTemIntro = false;
                        }
                        
                        // The GUID record only switches the skipping mode and is not stored.
                        if (rec.RecordType == S3Record.RECORD_TYPE_CFF_GUID)
                        {
                            S3ClientFarmFieldGUIDs guids = (S3ClientFarmFieldGUIDs)rec;
                            if (guids.ClientGUID == sADatasetGUID)
                            {
                                if (bIgnoreTemIntroIfDatasetMatches)
                                    ignoringTemIntro = true;
                            }
                        }
                        else if (rec is S3Marker && !ignoringTemIntro)
                        {
                            S3Marker mark = (S3Marker)rec;
                            // Closed and open polygon starts and model polygon points all go to
                            // the field boundary list.
                            if (mark.MarkerType == (byte)MarkerTypeEnum.StartClosedPolygonS3 || mark.MarkerType == (byte)MarkerTypeEnum.StartOpenPolygonS3
                                || mark.MarkerType == (byte)MarkerTypeEnum.ModelPolygonPoint)
                            {
                                // Only closed-polygon starts with no label get a generated one:
                                // the time of the last position read so far, in "G" general format
                                // for the current culture, or an empty string if no position has
                                // been read yet. Setting LabelString also rebuilds the marker's
                                // byte buffer.
                                if (mark.MarkerType == (byte)MarkerTypeEnum.StartClosedPolygonS3 && String.IsNullOrEmpty(mark.LabelString))
                                {
                                    if (m_Positions.Count > 0)
                                        mark.LabelString = string.Format("{0:G}", m_Positions.Last().TimeOfPosition);
                                    else
                                        mark.LabelString = string.Empty;
                                }

                                m_FieldBoundaryRecords.Add(mark);
                            }
                            else if ( (mark.MarkerType == (byte)MarkerTypeEnum.StartPointS3)
                                    || (mark.MarkerType == (byte)MarkerTypeEnum.EndPointS3)
                                    || (mark.MarkerType == (byte)MarkerTypeEnum.ContinousTag1PointS3) )
                            {                                
                                // Reference line start, end and continuous-tag markers follow the
                                // same time-label rule as closed polygon starts.
                                if (String.IsNullOrEmpty(mark.LabelString))
                                {
                                    //keine Bezeichnung, weil neuer Marker
                                    //Bezeichnung festlegen
                                    if (m_Positions.Count() > 0)
                                        mark.LabelString = string.Format("{0:G}", m_Positions.Last().TimeOfPosition);
                                    else
                                        mark.LabelString = string.Empty;
                                }
                                
                                m_ReferenceLineRecords.Add(mark);
                                
                            }
                            else
                            {
                                // Unlabeled markers of any other type are numbered in reading
                                // order. For example, the first such marker with type 7 gets the
                                // label "1(7)".
                                if (String.IsNullOrEmpty(mark.LabelString))
                                {
                                    //keine Bezeichnung, Bezeichnung festlegen
                                    nMarkerNumber++;
                                    mark.LabelString = string.Format("{0}({1})", nMarkerNumber, mark.MarkerType);
                                }

                                if (String.IsNullOrEmpty(mark.LabelString))
                                {
                                    log.Info("Der Marker: " + mark.MarkerType + " besitzt kein LabelString");
                                }
                                else
                                {
                                    m_OtherMarker.Add(mark);
                                }
                            }
                        }
                        else if (rec.RecordType == S3PositionCompressed.RECORD_TYPE && !ignoringTemIntro)
                        {
                            // Compressed positions are stored without any speed check.
                            m_Positions.Add((S3PositionBase)rec);
                        }
                        else if (rec.RecordType == S3Position.RECORD_TYPE && !ignoringTemIntro)
                        {
                            S3Position position = (S3Position)rec;
                            if (position.Speed > 0)
                            {
                                m_bHasSpeed = true;
                            }
                            m_Positions.Add(position);
                        }
                        else if (rec.RecordType == S3OutbackFileStatistics.RECORD_TYPE || rec.RecordType == S3OutbackJobInfo.RECORD_TYPE)
                        {
                            // Statistics and job info records both go to Records. Only the
                            // statistics record updates the offset, and the new value affects only
                            // the records read after it.
                            m_records.Add(rec);
                            // Zeitzonendefinition auslesen
                            if (rec.RecordType == S3OutbackFileStatistics.RECORD_TYPE)
                            {
                                S3OutbackFileStatistics record = rec as S3OutbackFileStatistics;
                                if (record != null)
                                    m_nTimeZoneOffset = record.TimeZoneOffset;
                            }
                        }
                        else if (rec is S3ABContourNode || rec.RecordType == S3Record.RECORD_TYPE_CONTOUR_COMPRESSED || rec.RecordType == S3Record.RECORD_TYPE_CONTOUR_SEGMENT)
                        {
                            // AB contour nodes, compressed contours and contour segments are all
                            // dropped while the skipping mode is active.
                            if (!ignoringTemIntro)
                                m_ContourLineRecords.Add(rec);
                        }
                        else if (rec is S3OutbackJobNotes)
                        {                            
                            S3OutbackJobNotes obj = (S3OutbackJobNotes)rec;
                            // For example, notes "Spray" and then " north" give "Spray north".
                            if(obj.JobNotes.Length > 0)
                            {
                                if(String.IsNullOrEmpty(m_sJobNotes))
                                    m_sJobNotes = obj.JobNotes;
                                else
                                    m_sJobNotes += obj.JobNotes;
                            }

                            // The notes record is kept in RemainingRecords as well.
                            m_RemainingRecords.Add(rec);
                        }
                        else
                        {
                            // Unmatched records are kept even while the skipping mode is active.
                            m_RemainingRecords.Add(rec);
                        }
                    }
                }


                // Gibt es keinen Wegpunkt mit gesetztem Break-Flag,
                // werden alle Wegpunkte mit Spray-Status "WasOn" auf "BreakFlagSet" gesetzt
                if (m_Positions != null && m_Positions.Find(delegate(S3PositionBase p) { return p.ExtractPositionFlagSprayStatus() == ((byte)eOutbackSprayStatus.BreakFlagSet); }) == null)
                {
                    // The check above covers positions from the whole file, so a single
                    // BreakFlagSet position anywhere leaves every WasOn position unchanged.
                    m_Positions.ForEach(delegate(S3PositionBase p)
                    {
                        if (p.ExtractPositionFlagSprayStatus() == ((byte)eOutbackSprayStatus.WasOn))
                        {
                            p.SetPositionFlagSprayStatus((byte)eOutbackSprayStatus.BreakFlagSet);
                        }
                    });
                }

            }
            catch (FormatException ex)
            {
                // FormatException from the header check is rethrown without logging. Every other
                // exception is logged and then rethrown.
                throw ex;
            }
            catch (Exception ex)
            {
                log.Error("In: S3FileHandler/ReadFromS3File :" + ex.ToString());
                throw;
            }
            finally
            {
                // Closing the reader also closes the FileStream, on every exit path.
                if (br != null)
                    br.Close();
            }
        }

        /// <summary>
        /// Reads decoded characters, not raw bytes, using the reader's encoding, which is UTF-8
        /// because the reader is constructed without one. It stops at a NUL or after nLengthMax
        /// characters, and the NUL is not part of the result.
        /// </summary>
        private string ReadString(ref BinaryReader br, int nLengthMax)
        {
            string ret = string.Empty;
            for (int i = 0; i < nLengthMax; i++)
            {
                char c = br.ReadChar();
                if (c == 0) break;
                ret += c;
            }
            return ret;
        }
    } 

    #endregion

    #region S3Marker

    /// <summary>
    /// Represents an S3 lightbar guidance marker.
    /// </summary>
    internal class S3Marker : S3Record
    {
        /// <summary>
        /// The handler tells markers apart by class, and the marker types below by MarkerType.
        /// </summary>
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_MARKER;
        // Marker types that only steer line following or the mode; they make no coded comment.
        public const byte FLAG_MARKER_TYPE_CALCULATE_ME_LINE_FOLLOW_MARKER = 134;
        public const byte FLAG_MARKER_TYPE_REQUEST_AUTO_MODE = 132;
        public const byte FLAG_MARKER_TYPE_SET_ME_TO_MANUAL = 133;
        protected byte m_bMarkerType;
        protected double m_dblLatitude;
        protected double m_dblLongitude;
        protected float m_fAltitude;
        protected string m_sLabelString;

        public byte MarkerType
        {
            get { return m_bMarkerType; }
        }

        public double Latitude
        {
            get { return m_dblLatitude; }
        }

        public double Longitude
        {
            get { return m_dblLongitude; }
        }

        public float Altitude
        {
            get { return m_fAltitude; }
        }

        /// <summary>
        /// Setting the label rebuilds the whole byte buffer from the current coordinates and label.
        /// </summary>
        public string LabelString
        {
            get { return m_sLabelString; }
            set { m_SetLabelString(value); }
        }

        /// <summary>
        /// A fixed length of 0 makes the file handler accept any stored length for markers.
        /// </summary>
        public S3Marker()
        {
            // Beim Lesen ist die Länge des Records in den Datenbytes gespeichert,
            // da diese variabel ist.
            m_bFixedLength = 0;
        }

        public S3Marker(byte bMarkerType, double dblLatitude, double dblLongitude, float fAltitude, string sLabelString)
        {
            // Beim Lesen ist die Länge des Records in den Datenbytes gespeichert,
            // da diese variabel ist.
            m_bFixedLength = 0;

            m_bStartFlag = STARTFLAG; //OutbackEngine-HD-2.4-2.6 Kap.5.2.4
            m_bType = RECORD_TYPE; //OutbackEngine-HD-2.4-2.6 Kap. 5.3.2.1 Tabelle 5.4
            m_bChecksum = 0; // Wird beim Schreiben automatisch berechnet
            m_bMarkerType = bMarkerType;
            m_dblLatitude = dblLatitude;
            m_dblLongitude = dblLongitude;
            m_fAltitude = fAltitude;
            // The label is set last so that the buffer built by the setter already contains the
            // other fields.
            m_SetLabelString(sLabelString);
        }

        /// <summary>
        /// Builds the write buffer in the same field order that InitWithData reads. A null label
        /// becomes empty, and the length byte is 26 + n + 1 for an n-character label. For example,
        /// "Row 3" gives length 32, a prefix byte of 6, then 5 label bytes and a zero.
        /// </summary>
        private void m_RecreateByteList()
        {
            if (m_sLabelString == null)
            {
                m_sLabelString = string.Empty;
            }

            // limit size of label to 228 chars, so that the record length (26 + label +
            // terminator) still fits its byte
            if (m_sLabelString.Length > 228)
            {
                // The largest allowed label gives 26 + 228 + 1 = 255.
                m_sLabelString = m_sLabelString.Substring(0, 228);
            }

            // String muss noch nicht Willkürlich gekürzt werden, da die länge eines
            // gelesenen Strings, bereits kleiner oder gleich 255 sein muss
            byte labelLength = (byte)m_sLabelString.Length;

            if (labelLength > 0)
            {
                m_bLength = (byte)(26 + labelLength + 1);
            }
            else
            {
                m_bLength = 26;
            }

            // A new buffer is created on every rebuild. The checksum byte holds the current
            // m_bChecksum until Write recalculates it.
            m_ChecksumBytes = new List<byte>();

            ToByteList(StartFlag);
            ToByteList(Length);
            ToByteList(m_bType);
            ToByteList(m_bChecksum);
            ToByteList(m_bMarkerType);
            ToByteList(m_dblLatitude);
            ToByteList(m_dblLongitude);
            ToByteList(m_fAltitude);

            // An empty label is written as a single zero byte, which InitWithData reads back as a
            // prefix of 0 with no characters.
            if (labelLength == 0)
            {
                // no string => only a zero-terminator
                ToByteList((byte)0);
            }
            else
            {
                // The prefix counts the label plus its terminator, matching the number of
                // characters InitWithData reads.
                ToByteList((byte)(labelLength + 1));
                ToByteList(m_sLabelString, labelLength, false, Encoding.Default);
                ToByteList((byte)0);
            }
        }

        private void m_SetLabelString(string newValue)
        {
            m_sLabelString = newValue;
            m_RecreateByteList();
        }

        /// <summary>
        /// Writes the buffer from the last label assignment after calling RecalculateChecksum on
        /// it.
        /// </summary>
        public virtual void Write(BinaryWriter bw, bool unicodeIsUTF8)
        {
            RecalculateChecksum();
            bw.Write(m_ChecksumBytes.ToArray());
        }

        /// <summary>
        /// Called after the shared header has been read, and reads the fields in buffer order. The
        /// label goes straight into the field, not through the setter, so no buffer is rebuilt
        /// here.
        /// </summary>
        public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;
            m_bMarkerType = br.ReadByte();
            m_dblLatitude = br.ReadDouble();
            m_dblLongitude = br.ReadDouble();
            m_fAltitude = br.ReadSingle();

            byte nLength = br.ReadByte();
            m_sLabelString = S3Service.ExtractAsciiZ(br.ReadChars(nLength));
        }

        /// <summary>
        /// This text appears in the handler's log line for invalid records. RecLen shows m_bLength.
        /// </summary>
        public override string ToString()
        {
            return string.Format("{0} [Type:{1}; Lat:{2:0.00000}; Long:{3:0.00000}; Alt:{4:0.00}; String:{5}; RecLen: {6}]",
                base.ToString(), S3Service.MarkerTypeName(m_bMarkerType), m_dblLatitude,
                m_dblLongitude, m_fAltitude, m_sLabelString, m_bLength);
        }
    } 

    #endregion

    #region S3OutbackJobInfoUnicodeExtension1

    internal class S3OutbackJobInfoUnicodeExtension1 : S3Record
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_JOB_INFO_UNICODE_EXTENSION;
        /// <summary>
        /// 154 covers the three 50-byte fields read in InitWithData plus the four header bytes.
        /// </summary>
        private const byte FIXED_LENGTH = 154;

        private string m_sFarmID;
        private string m_sFieldID;
        private string m_sOperatorID;

        public string FarmID { get { return m_sFarmID; } }
        public string FieldID { get { return m_sFieldID; } }
        public string OperatorID { get { return m_sOperatorID; } }

        public S3OutbackJobInfoUnicodeExtension1()
        {
            m_bFixedLength = FIXED_LENGTH;
        }

        /// <summary>
        /// Only stores the three strings. No byte buffer is built.
        /// </summary>
        public S3OutbackJobInfoUnicodeExtension1(string sFarmID, string sFieldID, string sOperatorID)
        {
            m_bFixedLength = FIXED_LENGTH;

            m_sFarmID = sFarmID;
            m_sFieldID = sFieldID;
            m_sOperatorID = sOperatorID;
        }

        public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;

            // Each field takes exactly 50 bytes whatever the text length, and decoding is left to
            // S3Service.UTF8OrUTF16ToString.
            byte[] data = br.ReadBytes(50);
            m_sFarmID = S3Service.UTF8OrUTF16ToString(data, data.Length);

            data = br.ReadBytes(50);
            m_sFieldID = S3Service.UTF8OrUTF16ToString(data, data.Length);

            data = br.ReadBytes(50);
            m_sOperatorID = S3Service.UTF8OrUTF16ToString(data, data.Length);
        }

        public override string ToString()
        {
            return string.Format("{0} (FrmId:{1}; FldId:{2}; OprtrId:{3})", base.ToString(), m_sFarmID, m_sFieldID, m_sOperatorID);
        }
    } 

    #endregion

    #region S3OutbackJobInfoUnicodeExtension2

    internal class S3OutbackJobInfoUnicodeExtension2 : S3Record
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_JOB_INFO_UNICODE_EXTENSION_2;
        /// <summary>
        /// 154 is the three 50-byte fields plus the four header bytes, as in the first extension.
        /// </summary>
        private const byte FIXED_LENGTH = 154;

        private string m_sMachineID;
        private string m_sOperationID;
        private string m_sCropID;

        public string MachineID { get { return m_sMachineID; } }
        public string OperationID { get { return m_sOperationID; } }
        public string CropID { get { return m_sCropID; } }

        public S3OutbackJobInfoUnicodeExtension2()
        {
            m_bFixedLength = FIXED_LENGTH;
        }

        public S3OutbackJobInfoUnicodeExtension2(string sMachineID, string sOperationID, string sCropID)
        {
            m_bFixedLength = FIXED_LENGTH;

            m_sMachineID = sMachineID;
            m_sOperationID = sOperationID;
            m_sCropID = sCropID;
        }

        /// <summary>
        /// Reads the same layout as the first extension: three fixed 50-byte fields, here the
        /// machine, operation and crop IDs.
        /// </summary>
        public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;

            byte[] data = br.ReadBytes(50);
            m_sMachineID = S3Service.UTF8OrUTF16ToString(data, data.Length);

            data = br.ReadBytes(50);
            m_sOperationID = S3Service.UTF8OrUTF16ToString(data, data.Length);

            data = br.ReadBytes(50);
            m_sCropID = S3Service.UTF8OrUTF16ToString(data, data.Length);
        }

        public override string ToString()
        {
            return string.Format("{0} (MachId:{1}; OperId:{2}; CropId:{3})", base.ToString(), m_sMachineID, m_sOperationID, m_sCropID);
        }
    } 

    #endregion

    #region S3OutbackJobNotes

    internal class S3OutbackJobNotes : S3Record
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_OUTBACK_JOB_NOTES;
        private string m_sJobNotes;

        public S3OutbackJobNotes()
        {
            // 101 is the 97-character notes field plus the four header values written first in
            // Write.
            m_bFixedLength = 101;
        }

        public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;
            // The notes field is always 97 characters long, and the text is passed to
            // S3Service.ExtractAsciiZ.
            m_sJobNotes = S3Service.ExtractAsciiZ(br.ReadChars(97));
        }

        /// <summary>
        /// The setter does not touch the byte buffer. Write builds it fresh on each call.
        /// </summary>
        public string JobNotes
        {
            get { return m_sJobNotes; }
            set { m_sJobNotes = value; }
        }

        /// <summary>
        /// Null notes are written as empty. The buffer is rebuilt with the header and a
        /// 97-character field in Encoding.Default, and its checksum is recalculated before writing.
        /// </summary>
        public void Write(BinaryWriter bw)
        {
            if (m_sJobNotes == null)
            {
                m_sJobNotes = string.Empty;
            }
            
            m_ChecksumBytes = new List<byte>();

            ToByteList(StartFlag);
            ToByteList(m_bFixedLength);
            ToByteList(RECORD_TYPE);
            ToByteList(m_bChecksum);
            ToByteList(m_sJobNotes, 97, true, System.Text.Encoding.Default);

            RecalculateChecksum();
            bw.Write(m_ChecksumBytes.ToArray());
        }

        public override string ToString()
        {
            return string.Format("{0} [Notes:{1}]", base.ToString(), m_sJobNotes);
        }
    } 

    #endregion

    #region S3OutbackSubArea

    internal class S3OutbackSubArea : S3Record
    {
        public const byte RECORD_TYPE = S3Record.RECORD_TYPE_OUTBACK_SUB_AREA;
        /// <summary>
        /// 35 is the four header bytes plus two mark numbers, a 4-byte float area and 25 text
        /// characters.
        /// </summary>
        private const byte FIXED_LENGTH = 35;

        private byte m_bStartMarkNo;
        private byte m_bEndMarkNo;
        private float m_fSubAreaArea;
        private string m_sSubAreaText;

        public S3OutbackSubArea()
        {
            m_bFixedLength = FIXED_LENGTH;
        }

        /// <summary>
        /// Reads start mark, end mark, area and text in the same order that Write emits them.
        /// </summary>
        public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;

            m_bStartMarkNo = br.ReadByte();
            m_bEndMarkNo = br.ReadByte();
            m_fSubAreaArea = br.ReadSingle();
            m_sSubAreaText = S3Service.ExtractAsciiZ(br.ReadChars(25));
        }

        /// <summary>
        /// Uses the same field order and sizes as InitWithData, so a record that was read can be
        /// written back in the same layout.
        /// </summary>
        public void Write(BinaryWriter bw)
        {
            if (m_sSubAreaText == null)
            {
                m_sSubAreaText = string.Empty;
            }

            m_ChecksumBytes = new List<byte>();

            ToByteList(StartFlag);
            ToByteList(FIXED_LENGTH);
            ToByteList(RECORD_TYPE);
            ToByteList(m_bChecksum);
            ToByteList(m_bStartMarkNo);
            ToByteList(m_bEndMarkNo);
            ToByteList(m_fSubAreaArea);
            ToByteList(m_sSubAreaText, 25, true, System.Text.Encoding.Default);

            RecalculateChecksum();
            bw.Write(m_ChecksumBytes.ToArray());
        }

        /// <summary>
        /// The area is printed with four decimals and an "ha" suffix.
        /// </summary>
        public override string ToString()
        {
            return string.Format("{0} [Start:{1}; End:{2}; Area:{3:0.0000} ha; Txt:{4}]",
                base.ToString(), m_bStartMarkNo, m_bEndMarkNo,
                m_fSubAreaArea, m_sSubAreaText);
        }
    } 

    #endregion
}
