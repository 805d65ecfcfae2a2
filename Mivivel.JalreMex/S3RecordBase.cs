/*
 * Reads the common S3 record frame and turns it into a typed record. Read consumes one record: a
 * 0xA5 start flag, a length byte that counts the four header bytes, a type byte, a checksum byte
 * and length - 4 data bytes. CreateRecord then picks the class for the type byte, checks its fixed
 * length, lets it parse the data bytes through InitWithData and copies the header fields over. For
 * writing, a subclass fills m_ChecksumBytes with the ToByteList overloads in wire order and calls
 * RecalculateChecksum before emitting the bytes.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Mivivel.General;
using System.IO;
using log4net;

namespace Mivivel.JalreMex
{
    internal class S3RecordBase
    {
        static readonly ILog log = AcLogManager.GetLogger(typeof(S3RecordBase));
        public const byte STARTFLAG = 165;

        /// <summary>
        /// Shared by all instances and created on first use. It is indexed by the type byte, so its
        /// 256 entries cover every possible value.
        /// </summary>
        static private bool[] s_abMessageShown = null;				// Only display each unknown type once

        protected byte m_bStartFlag = STARTFLAG;			// S3 files define files to be in a 0xA5 format

        protected byte m_bType;							// Reocrd type
        protected byte m_bLength;							// Length of Record
        protected byte m_bChecksum;						// checksum
        /// <summary>
        /// The data bytes after the 4-byte header, kept by Read and handed to the typed record.
        /// </summary>
        protected byte[] m_abData = null;                            // Remainder of record.

        /// <summary>
        /// Output buffer for writing. A subclass must create it before any ToByteList call, and
        /// index 3 is the checksum slot.
        /// </summary>
        protected List<byte> m_ChecksumBytes;
        /// <summary>
        /// Zero means variable length. A positive value is the only length byte CreateRecord
        /// accepts for that class.
        /// </summary>
        protected byte m_bFixedLength = 0;          //Fixed length of the records

        public byte StartFlag { get { return m_bStartFlag; } }

        public byte Checksum { get { return m_bChecksum; } }

        public byte RecordType { get { return m_bType; } } 

        public byte Length { get { return m_bLength; } set { m_bLength = value; } }

        public byte FixedLength { get { return m_bFixedLength; } }

        /// <summary>
        /// Returns false instead of throwing on a malformed record. After a wrong start flag only
        /// that one byte has been consumed, so the next call tries the following byte. After a
        /// truncated header or truncated data, the stream is moved to its end so a reading loop
        /// stops.
        /// </summary>
        public bool Read(ref BinaryReader br)
        {
            string s = "";
            bool bAtEOF = false;
            long nBytesRemaining = 0;

            m_bStartFlag = br.ReadByte();
            if (m_bStartFlag != STARTFLAG)
                s = string.Format("*** 0xA5 record magic expected. Position {0}! ***", br.BaseStream.Position);

            if (s.Length == 0)
            {
                nBytesRemaining = br.BaseStream.Length - br.BaseStream.Position;
                // The length, type and checksum bytes must all still be present.
                if (nBytesRemaining < 3)
                {
                    s = "*** Unexpected end of file within record header! ***";
                    bAtEOF = true;
                }
            }

            if (s.Length == 0)
            {
                m_bLength = br.ReadByte();
                m_bType = br.ReadByte();
                m_bChecksum = br.ReadByte();
                nBytesRemaining -= 3;

                // m_bLength includes the 4 header bytes, so a length of 16 needs 12 more bytes. A
                // length under 4 makes the right side negative; it passes this check and is caught
                // by the next one.
                if (nBytesRemaining < (m_bLength - 4))
                {
                    s = "*** Unexpected end of file within record data! ***";
                    bAtEOF = true;
                }
                else if (m_bLength <= 4)
                {
                    // The stream is left just after the header; no data bytes are skipped.
                    s = "*** Invalid record length (<= 4)! ***";
                }
                else
                {
                    m_abData = br.ReadBytes(m_bLength - 4);
                }

            }

            if (s.Length > 0)
            {
                if (bAtEOF)
                    br.BaseStream.Seek(0, SeekOrigin.End);
            }

            return (s.Length == 0);
        }

        public void ToByteList(string value, int length, bool zeroTerminate, Encoding encoding)
        {
            // Writes exactly length bytes. The encoded text is cut to length, or to length - 1
            // when zeroTerminate keeps room for a 0, and then padded with zeros. 'ABCDE' at length
            // 4 with zeroTerminate gives 'ABC' and one 0, and 'AB' gives 'AB' and two zeros. The
            // cut counts bytes, so a multi-byte character can be split.
            byte[] data = encoding.GetBytes(value);

            int numNonZeroBytes = data.Length;
            if (numNonZeroBytes >= length)
            {
                numNonZeroBytes = zeroTerminate ? (length - 1) : length;
            }

            for (int i = 0; i < numNonZeroBytes; i++)
            {
                m_ChecksumBytes.Add(data[i]);
            }
            for (int i = numNonZeroBytes; i < length; i++)
            {
                m_ChecksumBytes.Add(0);
            }
        }

        public void ToByteList(byte value)
        {
            m_ChecksumBytes.Add(value);
        }

        public void ToByteList(byte[] value)
        {
            m_ChecksumBytes.AddRange(value);
        }

        /// <summary>
        /// BitConverter emits the bytes in the machine's byte order: 4 bytes for a float, 8 for a
        /// double and 2 for either short type.
        /// </summary>
        public void ToByteList(float value)
        {
            m_ChecksumBytes.AddRange(BitConverter.GetBytes(value));
        }

        public void ToByteList(double value)
        {
            m_ChecksumBytes.AddRange(BitConverter.GetBytes(value));
        }

        public void ToByteList(short value)
        {
            m_ChecksumBytes.AddRange(BitConverter.GetBytes(value));
        }

        public void ToByteList(ushort value)
        {
            m_ChecksumBytes.AddRange(BitConverter.GetBytes(value));
        }

        /// <summary>
        /// XOR of the start flag, length, type and all data bytes, leaving out the checksum itself.
        /// For an intact record the result equals m_bChecksum, since the XOR of all bytes is then
        /// zero. Returns 0xff when the buffer does not hold length - 4 bytes.
        /// </summary>
        public byte CalculateChecksumFromReadBuffer()
        {
            byte checksum = m_bStartFlag;
            checksum ^= m_bLength;
            checksum ^= m_bType;

            int numDataBytes = m_bLength - 4;
            if (m_abData.Length != numDataBytes)
            { return 0xff; }

            for (int i = 0; i < numDataBytes; i++)
            {
                checksum ^= m_abData[i];
            }
            return checksum;
        }

        public void RecalculateChecksum()
        {
            // Needs at least four bytes. Start flag, length, type and checksum must come first,
            // matching the read side, so that index 3 is the checksum.
            byte xorResult = m_ChecksumBytes[0];
            for (int i = 1; i < m_ChecksumBytes.Count; i++)
            {
				if (i == 3)	// Skip the checksum byte itself
                {
                    continue;
                }
                xorResult ^= m_ChecksumBytes[i];
            }
            // The placeholder at index 3 is excluded from the XOR, so its value before this call
            // does not matter.
            m_ChecksumBytes[3] = xorResult;
        }

        protected string RecordBaseToString()
		{
			return string.Format("Type {0} ({1})", m_bType, S3Service.RecordTypeName(m_bType));
		}

        public override string ToString()
        {
            return RecordBaseToString();
        }

        /// <summary>
        /// Returns null for an unknown type, for a length that differs from the class's fixed
        /// length, or for data that makes InitWithData throw. IsValid is not consulted here.
        /// </summary>
        public S3Record CreateRecord(int nTimeZoneOffset)
        {
            S3Record r = null;

            switch (m_bType)
            {
                case S3Position.RECORD_TYPE:
                    r = new S3Position();
                    break;
                case S3PositionCompressed.RECORD_TYPE:
                    r = new S3PositionCompressed();
                    break;
                case S3ProductLoad.RECORD_TYPE:
                    r = new S3ProductLoad();
                    break;
                case S3GPSStatusExtended.RECORD_TYPE:
                    r = new S3GPSStatusExtended();
                    break;
                case S3Record.RECORD_TYPE_TARGET_APPLICATION_RATES:
                    r = new S3TargetApplicationRates();
                    break;
                case S3Record.RECORD_TYPE_APPLIED_RATES:
                    r = new S3AppliedRates();
                    break;
                case S3Compass.RECORD_TYPE:
                    r = new S3Compass();
                    break;
                case S3Marker.RECORD_TYPE:
                    r = new S3Marker();
                    break;
                case S3UnicodeMarker.RECORD_TYPE:
                    r = new S3UnicodeMarker();
                    break;
                case S3ABContourNode.RECORD_TYPE:
                    r = new S3ABContourNode();
                    break;
                case S3Record.RECORD_TYPE_CONTOUR_COMPRESSED:
                    r = new S3ABContourCompressed();
                    break;
                case S3Record.RECORD_TYPE_CONTOUR_SEGMENT:
                    r = new S3ABContourSegments();
                    break;
                case S3TotalBoundaryArea.RECORD_TYPE:
                    r = new S3TotalBoundaryArea();
                    break;
                case S3SystemHardware.RECORD_TYPE:
                    r = new S3SystemHardware();
                    break;
                case S3SwathingSetup.RECORD_TYPE:
                    r = new S3SwathingSetup();
                    break;
                case S3OutbackFileStatistics.RECORD_TYPE:
                    r = new S3OutbackFileStatistics();
                    break;
                case S3OutbackJobInfo.RECORD_TYPE:
                    r = new S3OutbackJobInfo();
                    break;
                case S3OutbackSubArea.RECORD_TYPE:
                    r = new S3OutbackSubArea();
                    break;
                case S3OutbackJobNotes.RECORD_TYPE:
                    r = new S3OutbackJobNotes();
                    break;
                case S3OutbackJobInfoUnicodeExtension1.RECORD_TYPE:
                    r = new S3OutbackJobInfoUnicodeExtension1();
                    break;
                case S3OutbackJobInfoUnicodeExtension2.RECORD_TYPE:
                    r = new S3OutbackJobInfoUnicodeExtension2();
                    break;
                case S3JobFilter.RECORD_TYPE:
                    r = new S3JobFilter();
                    break;
                case S3Record.RECORD_TYPE_CFF_GUID:
                    r = new S3ClientFarmFieldGUIDs();
                    break;
                default:
                    // An unknown type is logged at Info level only once per type value for the
                    // whole process.
                    if (s_abMessageShown == null)
                        s_abMessageShown = new bool[256];

                    if (s_abMessageShown[m_bType] == false)
                    {
						string sTypeName = string.Format("Der Typ {0} ({1}) wird noch nicht unterstützt.", 
                                                      m_bType, S3Service.RecordTypeName(m_bType));
                        log.Info(sTypeName);
                        s_abMessageShown[m_bType] = true;
                    }
                    break;

            }

            // A class with a fixed length rejects any other length byte before parsing begins.
            if (r != null && r.FixedLength > 0 && r.FixedLength != m_bLength)
            {
                string str = string.Format("For RecordType {0} the fixed length is {1}. The record length value of {2} is invalid.", 
                                           m_bType, r.FixedLength, m_bLength);
                log.Info(str);
                r = null;
            }

            if (r != null)
            {
                // The reader covers only the data bytes, so InitWithData starts at the first byte
                // after the header. Reads past the end raise an exception, which is caught below.
                BinaryReader br = new BinaryReader(new MemoryStream(m_abData), Encoding.Default);
                try
                {
                    r.InitWithData(this.RecordType, br, nTimeZoneOffset);
                }
                catch (Exception e)
                {
                    string strErr = string.Format("In: S3RecordBase/CreateRecord/InitWithData for RecordType {0}: ", m_bType);
                    log.Error(strErr + e.ToString());
                    r = null;
                }
            }

            if (r != null)
            {
                // The header values read by this instance are copied onto the typed record; its
                // type was already set by InitWithData.
                r.m_bStartFlag = m_bStartFlag;
                r.m_abData = m_abData;
                r.m_bChecksum = m_bChecksum;
                r.m_bLength = m_bLength;
                return r;
            }

            return null;
        }

        /// <summary>
        /// The default for fixed-length records. Variable-length classes override it to compare the
        /// length byte with their parsed content.
        /// </summary>
        public virtual bool IsValid()
        {
            return true;
        }
    }

    /// <summary>
    /// Base of every typed record. The constants are the type bytes that CreateRecord and the
    /// writers use.
    /// </summary>
    internal abstract class S3Record : S3RecordBase
    {
        // Record type byte of each record kind; each record class writes its own.
        public const byte RECORD_TYPE_POSITION = 1;
        public const byte RECORD_TYPE_POSITION_COMPRESSED = 2;
        public const byte RECORD_TYPE_VEHICLE_POSITION = 3;
        public const byte RECORD_TYPE_ACCUMULATED_AREAS = 4;
        public const byte RECORD_TYPE_PRODUCT_LOAD = 5;
        public const byte RECORD_TYPE_GPS_STATUS = 10;
        public const byte RECORD_TYPE_GPS_STATUS2 = 11;
        public const byte RECORD_TYPE_SWATH_NUMBER = 12;
        public const byte RECORD_TYPE_FLOW_MONITOR_CONTROL = 30;
        public const byte RECORD_TYPE_DUAL_FLOW_MONITOR_CONTROL = 31;
        public const byte RECORD_TYPE_FLOW_TARGET_RATES = 32;
        public const byte RECORD_TYPE_DUAL_FLOW_TARGET_RATES = 33;
        public const byte RECORD_TYPE_TARGET_APPLICATION_RATES = 34;
        public const byte RECORD_TYPE_SPRAY_EDGES = 35;
        public const byte RECORD_TYPE_APPLIED_RATES = 36;
        public const byte RECORD_TYPE_FIRE_DRY_GATES_STATUS = 37;
        public const byte RECORD_TYPE_SECTION_GEOMETRY = 38;
        public const byte RECORD_TYPE_SECTION_BITMASK = 39;
        public const byte RECORD_TYPE_COMPASS = 40;
        public const byte RECORD_TYPE_LASER_ALTIMETER = 41;
        public const byte RECORD_TYPE_WIND = 42;
        public const byte RECORD_TYPE_MARKER = 60;
        public const byte RECORD_TYPE_MARKER_UNICODE = 61;
        public const byte RECORD_TYPE_CONTOUR = 62;
        public const byte RECORD_TYPE_CONTOUR_COMPRESSED = 63;
        public const byte RECORD_TYPE_CONTOUR_SEGMENT = 64;
        public const byte RECORD_TYPE_BOUNDARY = 65;
        public const byte RECORD_TYPE_PIVOT_STRUCTURE = 66;
        public const byte RECORD_TYPE_SETUP = 100;
        public const byte RECORD_TYPE_HARDWARE = 101;
        public const byte RECORD_TYPE_CALIBRATION = 102;
        public const byte RECORD_TYPE_ENVIRONMENTAL = 103;
        public const byte RECORD_TYPE_SWATH_SETUP = 104;
        public const byte RECORD_TYPE_SWATH_SETUP_OVERLAP = 105;
        public const byte RECORD_TYPE_DIFF_SETUP = 106;
        public const byte RECORD_TYPE_LBAND_DIAGNOSTICS = 107;
        public const byte RECORD_TYPE_FLOW_SETUP = 108;
        public const byte RECORD_TYPE_IMPORTED_MAP_INFO = 109;
        public const byte RECORD_TYPE_JOB_STRING = 110;
        public const byte RECORD_TYPE_IMPORTED_MAP_INFO_NAME = 111;
        public const byte RECORD_TYPE_MULTI_POSITION = 150;
        public const byte RECORD_TYPE_MULTI_TARGET_APPLICATION_RATES = 151;
        public const byte RECORD_TYPE_MULTI_APPLIED_RATES = 152;
        public const byte RECORD_TYPE_MULTI_SECTIONO_GEOMETRY = 153;
        public const byte RECORD_TYPE_MULTI_SECTION_BITMASK = 154;
        public const byte RECORD_TYPE_MULTI_FLOW_SETUP = 155;
        public const byte RECORD_TYPE_MULTI_IMPORTED_MAP_INFO = 156;
        public const byte RECORD_TYPE_MULTI_DETAIL = 157;
        public const byte RECORD_TYPE_FILE_STATS = 201;
        public const byte RECORD_TYPE_OUTBACK_JOB_INFO = 202;
        public const byte RECORD_TYPE_OUTBACK_SUB_AREA = 203;
        public const byte RECORD_TYPE_OUTBACK_JOB_NOTES = 204;
        public const byte RECORD_TYPE_OUTBACK_JOB_NOTES_EXTENSION = 205;
        public const byte RECORD_TYPE_JOB_INFO_UNICODE_EXTENSION = 206;
        public const byte RECORD_TYPE_JOB_INFO_UNICODE_EXTENSION_2 = 207;
        public const byte RECORD_TYPE_FILTER = 208;
        public const byte RECORD_TYPE_CFF_GUID = 209;
        public const byte RECORD_TYPE_MESSAGE1 = 240;
        public const byte RECORD_TYPE_MESSAGE2 = 241;
        public const byte RECORD_TYPE_MESSAGE3 = 242;
        public const byte RECORD_TYPE_MESSAGE4 = 243;
        public const byte RECORD_TYPE_MESSAGE5 = 244;

        // Derived types only
        public abstract void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset);
    }

}
