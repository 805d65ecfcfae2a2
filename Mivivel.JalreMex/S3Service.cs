/*
 * Static helpers shared by the S3 record classes. They turn record, marker and pattern type codes
 * into display names, pack and unpack a five-byte bit-field timestamp, and clean or convert
 * fixed-width character and byte fields. Record readers such as S3SwathingSetup and
 * S3SystemHardware pass raw char blocks through ExtractAsciiZ, and S3SwathingSetup.ToString takes
 * its pattern label from PatternTypeName. UTF8OrUTF16ToString gates raw bytes and hands them to a
 * two-stage detector. That detector first trims at an aligned double zero, then tries byte-order
 * marks, UTF-8 byte patterns, zero-byte ratios and an embedded charset name before falling back to
 * Encoding.Default. No state is kept between calls.
 */
using System;
using System.Text;
using System.IO;

using Mivivel.General;


namespace Mivivel.JalreMex
{
    class S3Service
    {
        /// <summary>
        /// Overload for callers that only need the label; the known-type flag is discarded, so an
        /// unknown code just yields the "#unknown#" text.
        /// </summary>
        public static string RecordTypeName(byte bRecordType)
        {
            bool b;
            return RecordTypeName(bRecordType, out b);
        }

        /// <summary>
        /// Maps a record type byte to its display name. isKnownRecordType is set true up front and
        /// cleared only in the default branch. The case labels are compile-time constants on
        /// S3Record, so two of them sharing a value would not compile.
        /// </summary>
        public static string RecordTypeName(byte bRecordType, out bool isKnownRecordType)
        {
            isKnownRecordType = true;
            switch (bRecordType)
            {
                case S3Record.RECORD_TYPE_POSITION: return "Position";
                case S3Record.RECORD_TYPE_POSITION_COMPRESSED: return "Position (Compressed)";
                case S3Record.RECORD_TYPE_VEHICLE_POSITION: return "Vehicle Position";
                case S3Record.RECORD_TYPE_ACCUMULATED_AREAS: return "Accumulated Areas";
                case S3Record.RECORD_TYPE_PRODUCT_LOAD: return "Product Load";
                case S3Record.RECORD_TYPE_GPS_STATUS: return "GPS Status";
                case S3Record.RECORD_TYPE_GPS_STATUS2: return "GPS Status Extended";
                case S3Record.RECORD_TYPE_SWATH_NUMBER: return "Swath Number";
                case S3Record.RECORD_TYPE_FLOW_MONITOR_CONTROL: return "Flow Monitor/Control";
                case S3Record.RECORD_TYPE_DUAL_FLOW_MONITOR_CONTROL: return "Dual Flow Monitor/Control";
                case S3Record.RECORD_TYPE_FLOW_TARGET_RATES: return "Flow Target Rates";
                case S3Record.RECORD_TYPE_DUAL_FLOW_TARGET_RATES: return "Dual Flow Target Rates";
                case S3Record.RECORD_TYPE_TARGET_APPLICATION_RATES: return "Target Application Rates";
                case S3Record.RECORD_TYPE_SPRAY_EDGES: return "Spray Edges";
                case S3Record.RECORD_TYPE_APPLIED_RATES: return "Applied Rates";
                case S3Record.RECORD_TYPE_FIRE_DRY_GATES_STATUS: return "Fire/Dry Gates Status";
                case S3Record.RECORD_TYPE_SECTION_GEOMETRY: return "Section Geometry";
                case S3Record.RECORD_TYPE_SECTION_BITMASK: return "Section Bitmask";
                case S3Record.RECORD_TYPE_COMPASS: return "Compass";
                case S3Record.RECORD_TYPE_LASER_ALTIMETER: return "Laser Altimeter";
                case S3Record.RECORD_TYPE_WIND: return "Wind";
                case S3Record.RECORD_TYPE_MARKER: return "Marker";
                case S3Record.RECORD_TYPE_MARKER_UNICODE: return "Marker - Unicode";
                case S3Record.RECORD_TYPE_CONTOUR: return "AB Contour Node";
                case S3Record.RECORD_TYPE_CONTOUR_COMPRESSED: return "AB Contour (Compressed)";
                case S3Record.RECORD_TYPE_CONTOUR_SEGMENT: return "AB Contour Segments";
                case S3Record.RECORD_TYPE_BOUNDARY: return "Total Boundary Area";
                case S3Record.RECORD_TYPE_PIVOT_STRUCTURE: return "Pivot Structure";
                case S3Record.RECORD_TYPE_SETUP: return "System Setup";
                case S3Record.RECORD_TYPE_HARDWARE: return "System Hardware";
                case S3Record.RECORD_TYPE_CALIBRATION: return "System Calibration";
                case S3Record.RECORD_TYPE_ENVIRONMENTAL: return "Environmental";
                case S3Record.RECORD_TYPE_SWATH_SETUP: return "Swathing Setup";
                case S3Record.RECORD_TYPE_SWATH_SETUP_OVERLAP: return "Swathing Setup_Overlap";
                case S3Record.RECORD_TYPE_DIFF_SETUP: return "Radio/Differential Setup";
                case S3Record.RECORD_TYPE_LBAND_DIAGNOSTICS: return "L-Band Diagnostics";
                case S3Record.RECORD_TYPE_FLOW_SETUP: return "Flow Setup";
                case S3Record.RECORD_TYPE_IMPORTED_MAP_INFO: return "Prescription Map Info String";
                case S3Record.RECORD_TYPE_JOB_STRING: return "Job Info String";
                case S3Record.RECORD_TYPE_IMPORTED_MAP_INFO_NAME: return "Job Info NAME String";
                case S3Record.RECORD_TYPE_MULTI_POSITION: return "Multi Implement Position";
                case S3Record.RECORD_TYPE_MULTI_TARGET_APPLICATION_RATES: return "Multi Implement Target Application Rates";
                case S3Record.RECORD_TYPE_MULTI_APPLIED_RATES: return "Multi Implement Applied Rates";
                case S3Record.RECORD_TYPE_MULTI_SECTIONO_GEOMETRY: return "Multi Implement Section Geometry";
                case S3Record.RECORD_TYPE_MULTI_SECTION_BITMASK: return "Multi Implement Section Bitmask";
                case S3Record.RECORD_TYPE_MULTI_FLOW_SETUP: return "Multi Implement Flow Setup";
                case S3Record.RECORD_TYPE_MULTI_IMPORTED_MAP_INFO: return "Multi Implement Prescription Map Info String";
                case S3Record.RECORD_TYPE_MULTI_DETAIL: return "Multi Implement Map channels and booms";
                case S3Record.RECORD_TYPE_FILE_STATS: return "OUTBACK File Statistics";
                case S3Record.RECORD_TYPE_OUTBACK_JOB_INFO: return "OUTBACK Job Info";
                case S3Record.RECORD_TYPE_OUTBACK_SUB_AREA: return "OUTBACK Sub Area";
                case S3Record.RECORD_TYPE_OUTBACK_JOB_NOTES: return "OUTBACK Job Notes";
                case S3Record.RECORD_TYPE_OUTBACK_JOB_NOTES_EXTENSION: return "OUTBACK Job Notes Extension";
                case S3Record.RECORD_TYPE_JOB_INFO_UNICODE_EXTENSION: return "OUTBACK Job Info - Unicode Extension 1";
                case S3Record.RECORD_TYPE_JOB_INFO_UNICODE_EXTENSION_2: return "OUTBACK Job Info - Unicode Extension 2";
                case S3Record.RECORD_TYPE_FILTER: return "Job Filter";
                case S3Record.RECORD_TYPE_CFF_GUID: return "Client Farm Field GUIDs";
                case S3Record.RECORD_TYPE_MESSAGE1: return "Message 1";
                case S3Record.RECORD_TYPE_MESSAGE2: return "Message 2";
                case S3Record.RECORD_TYPE_MESSAGE3: return "Message 3";
                case S3Record.RECORD_TYPE_MESSAGE4: return "Message 4";
                case S3Record.RECORD_TYPE_MESSAGE5: return "Message 5";
                       
                default:
                    isKnownRecordType = false;
                    return "#unknown#";
            }
        }
        /// <summary>
        /// Marker codes are sparse: 0–10, 20–31, 127, 128–133 and 255 have names. Any other byte,
        /// for example 15, gives "#unknown 15#", so the raw value stays visible in the output.
        /// </summary>
        public static string MarkerTypeName(byte bMarkerType)
        {
            switch (bMarkerType)
            {
                case 0 : return "Plus (+)";
                case 1 : return "Triangle (?)";
                case 2 : return "Cross (X)";
                case 3 : return "Square (|)";
                case 4 : return "Dot";
                case 5 : return "Swath 'A'";
                case 6 : return "Swath 'B'";
                case 7 : return "Swath 'C'";
                case 8 : return "Waypoint (?)";
                case 9 : return "Return";
                case 10: return "Green Flag";
                case 20: return "Last spray point";
                case 21: return "Type 1";
                case 22: return "Type 2";
                case 23: return "Type 3";
                case 24: return "Type 4";
                case 25: return "Type 5";
                case 26: return "Type 6";
                case 27: return "Type 7";
                case 28: return "Type 8";
                case 29: return "Type 9";
                case 30: return "Type 10";
                case 31: return "Editable mark for S3";
                case 127: return "Mark Pivot";
                case 128: return "Polygon Continuation vertex";
                case 129: return "Start Open polyline";
                case 130: return "Start Inclusion polygon";
                case 131: return "Start Exclusion polygon";
                case 132: return "Steer ON";
                case 133: return "Steer OFF";
                case 255: return "Mark type NULL";
                default : return string.Format("#unknown {0}#", bMarkerType);
            }
        }
        /// <summary>
        /// Pattern codes 0–10 are named; anything else comes back as "#unknown N#" with the decimal
        /// value, as in MarkerTypeName.
        /// </summary>
        public static string PatternTypeName(byte bPatternType)
        {
            switch (bPatternType)
            {
                case 0 : return "Back-to-Back";
                case 1 : return "Racetrack";
                case 2 : return "Squeeze";
                case 3 : return "Quick Racetrack";
                case 4 : return "Reverse Racetrack";
                case 5 : return "Expand";
                case 6 : return "Auto Lock";
                case 7 : return "Back-to-Back-1";
                case 8 : return "Contour";
                case 9 : return "Contour/Headland";
                case 10: return "Area Measurement";
                default: return string.Format("#unknown {0}#", bPatternType);
            }
        }
        /// <summary>
        /// Unpacks a five-byte bit-packed timestamp; only the first five bytes are read. Byte 0
        /// holds the month (low nibble) and the low four year bits. Byte 1 holds hundredths in bits
        /// 0–6 and seconds bit 0 in bit 7. Byte 2 holds seconds bits 1–5 and minute bits 0–2. Byte
        /// 3 holds minute bits 3–5 and the hour. Byte 4 holds the day and the top three year bits.
        /// nTimeZoneOffset is added in minutes.
        /// </summary>
        public static DateTime ExtractTimeStamp(byte[] abData, int nTimeZoneOffset)
        {
            // Fewer than five bytes throws rather than returning a fallback; a null array fails on
            // Length with NullReferenceException.
            if (abData.Length < 5)
                throw new ArgumentException("Array too small.");

            byte bTS1 =  (byte)(abData[1] & 0x7F);
            // Seconds span two bytes. For example, byte 1 = 0x85 gives bTS1 = 5 and a low seconds
            // bit of 1, and byte 2 with low bits 0x0A adds 10 << 1 = 20, so bTS2 = 21.
            byte bTS2 = (byte)(((abData[1] & 0x80)>>7) + ((abData[2] & 0x1F)<<1));
            byte bMinute = (byte)(((abData[2] & 0xE0)>>5) + ((abData[3] & 0x07)<<3));
            byte bHour   = (byte)((abData[3] & 0xF8)>>3);

            byte bDay    = (byte)( abData[4] & 0x1F);

            byte bMonth;
            byte bYear;

            byte bMonth1   = (byte)((abData[4] & 0xE0)>>5);

            bMonth  = (byte)(abData[0] & 0x0F);
            bYear  = (byte)((abData[0] & 0xF0)>>4);

            // The year field is seven bits, the high three from byte 4 and the low four from byte
            // 0, so it ranges 0–127, or 1993–2120 after the offset; the check below caps it at
            // 2100.
            int year = (bMonth1 << 4)+bYear;

            year = year + 1993;

            // Fields are unsigned bytes, so the lower bounds of 0 never fail. Out-of-range values
            // return the fallback at one second past midnight, which differs from the midnight
            // fallback set in the catch below.
            if ((1990 <= year) &&(year <= 2100) && 
                (   1 <= bMonth) && (bMonth <=  12) && 
                (   1 <= bDay  ) && (bDay   <=  31) && 
                (   0 <= bHour ) && (bHour  <=  23) && 
                (   0 <= bMinute)&& (bMinute<=  59) && 
                (   0 <= bTS2  ) && (bTS2   <=  59))
            {
                DateTime dt;
                try
                {
                    // The day is only checked against 31, so day 31 in a 30-day month reaches here
                    // and throws. The catch turns that, or an overflow from the offset, into the
                    // fixed midnight fallback.
                    dt = new DateTime(year, bMonth, bDay, bHour, bMinute, bTS2);
                    // bTS1 counts hundredths, so up to 127 × 10 = 1270 ms can be added, which may
                    // carry into the next second.
                    dt = dt.AddMilliseconds(bTS1 * 10);
                    if (nTimeZoneOffset != 0)
                         dt = dt.AddMinutes(nTimeZoneOffset);
                }
                catch
                {
                    dt = new DateTime(1990, 1, 1, 0, 0, 0);
                }

                return dt;
            }
            else
                return new DateTime(1990, 1, 1, 0, 0, 1);
        }
        /// <summary>
        /// Packs a DateTime into the same five-byte layout that ExtractTimeStamp reads. Each field
        /// is built as a zero-padded binary string, and bits are sliced across byte boundaries.
        /// Hundredths are written as zero and no time-zone shift is applied, so for years
        /// 1993–2100, decoding with offset 0 gives the value back truncated to whole seconds.
        /// </summary>
        public static byte[] CreateS3TimeStamp(DateTime date)
        {
            try
            {
                byte[] ret = new byte[5];

                // The year offset from 1993 goes in seven bits. A date before 1993 makes it
                // negative; its 32-digit binary string overflows Convert.ToInt64 in
                // IntToBinaryString, which sends control to the catch.
                string year   = IntToBinaryString(date.Year-1993, "{0:0000000}"); //7bit
                string day    = IntToBinaryString(date.Day, "{0:00000}"); //5bit
                string month  = IntToBinaryString(date.Month, "{0:0000}"); //4bits
                string hour   = IntToBinaryString(date.Hour, "{0:00000}"); //5bits
                string minute = IntToBinaryString(date.Minute, "{0:000000}"); //6bits
                string second = IntToBinaryString(date.Second, "{0:000000}"); //6bits
                string usec   = IntToBinaryString(0, "{0:0000000}"); //7bits

                // The strings are most significant bit first. year.Substring(3, 4) is the low four
                // year bits and year.Substring(0, 3) the high three. second.Substring(5, 1) is the
                // lowest seconds bit, which becomes bit 7 of byte 1 ahead of the seven zero
                // hundredths bits.
                string part1 = year.Substring(3, 4) + month;
                string part2 = second.Substring(5, 1) + usec;
                string part3 = minute.Substring(3, 3) + second.Substring(0, 5);
                string part4 = hour + minute.Substring(0, 3);
                string part5 = year.Substring(0, 3) + day;

                // Convert.ToInt32 with base 2 parses each eight-character string back into one
                // byte.
                ret[0] = (byte)Convert.ToInt32(part1, 2);
                ret[1] = (byte)Convert.ToInt32(part2, 2);
                ret[2] = (byte)Convert.ToInt32(part3, 2);
                ret[3] = (byte)Convert.ToInt32(part4, 2);
                ret[4] = (byte)Convert.ToInt32(part5, 2);

                return ret;

            }
            catch (Exception )
            {
                // Any exception re-encodes the current local time instead, so the caller gets a
                // stamp rather than an error.
                return CreateS3TimeStamp(DateTime.Now);
            }

        }

        /// <summary>
        /// True for eight record types (positions, extended GPS status, target and applied rates,
        /// section bitmask and flow setup); every other type, known or not, gives false.
        /// </summary>
        public static bool IsLogRecord(byte recordType)
        {
            switch (recordType)
            {
                case S3Record.RECORD_TYPE_POSITION:
                case S3Record.RECORD_TYPE_POSITION_COMPRESSED:
                case S3Record.RECORD_TYPE_VEHICLE_POSITION:
                case S3Record.RECORD_TYPE_GPS_STATUS2:
                case S3Record.RECORD_TYPE_TARGET_APPLICATION_RATES:
                case S3Record.RECORD_TYPE_APPLIED_RATES:
                case S3Record.RECORD_TYPE_SECTION_BITMASK:
                case S3Record.RECORD_TYPE_FLOW_SETUP:
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Renders the value in base 2, reads those digits back as a decimal Int64, then formats
        /// them with the zero-pad pattern. For example, 5 gives "101", then 101, then "0000101"
        /// with "{0:0000000}". The pattern only pads, so a value needing more digits comes back
        /// longer.
        /// </summary>
        private static string IntToBinaryString(int intValue, string format)
        {
            string binaryString;
            binaryString = Convert.ToString(intValue, 2);
            binaryString = string.Format(format,Convert.ToInt64(binaryString));

            return binaryString;
        }

        /// <summary>
        /// Keeps the chars before the first '\0' (or the whole array if there is none) and drops
        /// control characters, so {'A','\t','B','\0','C'} gives "AB". An empty array or a leading
        /// '\0' gives an empty string. The catch rethrows unchanged, so a null array still raises
        /// NullReferenceException.
        /// </summary>
        public static string ExtractAsciiZ(char[] achData)
        {
            try
            {
                if (achData.Length <= 0)
                    return string.Empty;

                int nPos = Array.IndexOf(achData, '\0');
                if (nPos < 0)
                    nPos = achData.Length;
                if (nPos <= 0)
                    return string.Empty;

                // clean is sized for the case where no control characters are dropped; nLen counts
                // the chars kept and bounds the new string.
                char[] clean = new char[nPos];
                int nLen = 0;

                for (int i = 0; i < nPos; i++)
                    if (!Char.IsControl(achData[i]))
                    {
                        clean[nLen] = achData[i];
                        nLen++;
                    }

                return new string(clean, 0, nLen);
            }
            catch
            {
                throw;
            }

        }

        // If the string is NULL terminated the string from the beginning to the first null char.
        // If no null char were found an empty string is returned "".
        // If there is some other char in front of the null char, the string prior to the null char is returned.
        // If the first char is a null char an emtpy string is returned "".
        public static string ShortenString(string inputString)
        {
            try
            {
                // A null inputString throws from IndexOf, and the catch passes that exception on
                // unchanged.
                int pos = inputString.IndexOf('\0');
                if (pos < 0)
                    return string.Empty;
                else if (pos == 0)
                    return string.Empty;
                else 
                    return inputString.Substring(0, pos);
            }

            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Decodes a zero-terminated text field whose encoding is not known in advance; input that
        /// fails the gates below returns an empty string. dataLength only drives those gates: the
        /// full data array, not just its first dataLength bytes, goes to detectTextEncoding.
        /// </summary>
        public static string UTF8OrUTF16ToString(byte[] data, int dataLength)
        {
            string jobString = "";

            // Make sure that we don't read in too much data
            if (dataLength > data.Length)
                dataLength = data.Length;

            // 0 would be an empty string, 1 should never occur since there should be at least one terminating 0 but to make sure.
            if (dataLength >= 0 && dataLength != 0 && dataLength != 1)
            {
                // Detect if the data at the beginning might indicate that this text might be UTF-16, because there are many zeros inside the first two bytes
                if (!(data[0] == 0 && data[1] == 0))
                {
                    // Detect if the data at the end might indicate that this text might be UTF16 formated, because there are zeros inside the data other then the terminating zero
                    if (data[dataLength - 1] == 0)
                    {
                        // The Encoding returned is discarded; only the decoded text, cut at its
                        // first '\0', is kept.
                        detectTextEncoding(data, out jobString);
                    }
                }
            }
            return jobString;
        }

        /// <summary>
        /// Builds a fixed-size char field: shorter text is padded with '\0', longer text is cut at
        /// length, and zeroTerminate then overwrites the last slot. For example, ("ABCDEF", 4,
        /// true) gives A, B, C, '\0'. With length 0 and zeroTerminate, index -1 throws
        /// IndexOutOfRangeException; a negative length throws when the array is created.
        /// </summary>
        public static char[] StringToCharArray(string text, int length, bool zeroTerminate)
        {
            if (text == null)
                text = string.Empty;

            char[] result = new char[length];
            for (int i = 0; i < length; i++)
            {
                if (i >= text.Length)
                    result[i] = '\0';
                else
                    result[i] = text[i];
            }
            if (zeroTerminate)
                result[length - 1] = '\0';

            return result;
        }

        /// <summary>
        /// ASCIIEncoding writes one byte per char and replaces any char above 0x7F with '?'; a null
        /// str throws ArgumentNullException.
        /// </summary>
        public static byte[] StringToByteArray(string str)
        {
            // Converts a string into a byte array assuming the CharSet ISO8859-1
            System.Text.ASCIIEncoding encoding = new System.Text.ASCIIEncoding();
            return encoding.GetBytes(str);
        }

        /// <summary>
        /// Array.Exists looks for any nonzero byte, so the result is true when there is none. An
        /// empty array therefore counts as all zeros, and a null one throws ArgumentNullException.
        /// </summary>
        public static bool AllZeros(byte[] data)
        {
            // How come there is no built-in function to determine an empty array?
            bool empty = Array.Exists(data, delegate(byte e){ return e != 0; });
            return !empty;
        }

        /// <summary>
        /// Maps the three X_ node types onto their S3 counterparts and returns every other value
        /// unchanged.
        /// </summary>
        public static NodeTypeEnum QuirkContourNodeType(NodeTypeEnum nodeType)
        {
            switch (nodeType)
            {
                case NodeTypeEnum.X_A_StartingPoint: //handling trial Z100 files
                    nodeType = NodeTypeEnum.A_StartingPointS3;
                    break;
                case NodeTypeEnum.X_B_EndingPoint: //handling trial Z100 files
                    nodeType = NodeTypeEnum.B_EndingPointS3;
                    break;
                case NodeTypeEnum.X_ContinousPoint: //handling trial Z100 files
                    nodeType = NodeTypeEnum.ContinousPointS3;
                    break;
            }

            return nodeType;
        }
        /// <summary>
        /// First stage: walks aligned byte pairs and cuts the buffer at the first pair that is zero
        /// in both bytes. A zero pair at offset 0 returns Encoding.Default with empty text and
        /// decodes nothing. Array.Resize allocates a new array and rebinds only the local b,
        /// leaving the caller's buffer as is. For example, 'H',0,'i',0,0,0 is cut to four bytes,
        /// which the second stage reads as little-endian UTF-16 "Hi".
        /// </summary>
        private static Encoding detectTextEncoding(byte[] /*IN*/ b, out string text)
        {
            text = "";
            int a;
            // Only pairs starting at even offsets are tested, so a zero pair at odd offsets, as in
            // 'A',0,0,'B', is not a cut point.
            for (a = 0; a + 1 < b.Length; a += 2)
            {
                if (b[a + 0] == 0 && b[a + 1] == 0)
                {
                    if (a == 0)
                        return Encoding.Default;

                    Array.Resize<byte>(ref b, a);
                    break;
                }
            }

            string text2;
            // Only the first 1000 bytes at most are inspected to choose the encoding, but the
            // whole, possibly trimmed, buffer is decoded.
            Encoding e = detectTextEncoding(b, out text2, 1000);

            int ix = text2.IndexOf('\0'); //the termination might be something other then \0, look for it
            if (ix >= 0)
                text = text2.Substring(0, ix);
            else
                text = text2;

            return e;
        }
        
        /// <summary>
        /// Second stage: tries byte-order marks, then a UTF-8 byte-pattern scan, then zero-byte
        /// ratios for UTF-16, then a charset= or encoding= name inside the text, and finally
        /// Encoding.Default. The first test that matches decides both the returned Encoding and the
        /// text. taster limits how many leading bytes the heuristics inspect, with 0 meaning the
        /// whole buffer.
        /// </summary>
        private static Encoding detectTextEncoding(byte[] /*IN*/ b, out string text, int taster /* look only at the first <taster> uint8 s */)
        {
            // Text with a mark is decoded after the mark, so the mark never appears in the text.
            // The four-byte UTF-32 marks are tested before the two-byte UTF-16 ones because the
            // UTF-32 little-endian mark FF FE 00 00 starts with the UTF-16 little-endian mark FF
            // FE.
            if (b.Length >= 4 && b[0] == 0 && b[1] == 0 && b[2] == 0xFE && b[3] == 0xFF)
            {
                // UTF-32 BigEndian --- != BigEndianUNICODE aka UTF-16
                text = Encoding.GetEncoding("utf-32BE").GetString(b, 4, b.Length - 4);
                return  Encoding.GetEncoding("utf-32BE");
            }

            if (b.Length >= 4 && b[0] == 0xFF && b[1] == 0xFE && b[2] == 0 && b[3] == 0)
            {
                text = Encoding.UTF32.GetString(b, 4, b.Length - 4);
                return Encoding.UTF32;
            }

            if (b.Length >= 2 && b[0] == 0xFE && b[1] == 0xFF)
            {
                text = Encoding.BigEndianUnicode.GetString(b, 2, b.Length - 2);
                return Encoding.BigEndianUnicode;
            }

            if (b.Length >= 2 && b[0] == 0xFF && b[1] == 0xFE)
            {
                text = Encoding.Unicode.GetString(b, 2, b.Length - 2); // BOM = 2 Octets
                return Encoding.Unicode;
            }
            if (b.Length >= 3 && b[0] == 0xEF && b[1] == 0xBB && b[2] == 0xBF)
            {
                text = Encoding.UTF8.GetString(b, 3, b.Length - 3);
                return Encoding.UTF8;
            }
            // Only the three bytes '+', '/', 'v' are checked and skipped as the UTF-7 signature.
            if (b.Length >= 3 && b[0] == '+' && b[1] == '/' && b[2] == 'v')
            {
                text = Encoding.UTF7.GetString(b, 3, b.Length - 3);
                return Encoding.UTF7;
            }

            { // --- non-BOM UNICODE detection ---
                if (taster == 0 || taster > b.Length)
                    taster = b.Length;

                // --- UTF8Encoding aka UTF8W WITHOUT BOM --- http://www.faqs.org/rfcs/rfc3629.html
                bool isUtf8 = false;
                // Stops four bytes short of taster, so the four-byte check, which reads b[i + 3],
                // stays inside the inspected range; those last bytes are not examined. isUtf8 ends
                // true only if at least one well-formed multi-byte sequence was seen and no
                // examined byte broke the patterns. Pure ASCII therefore stays false and falls
                // through to the later tests.
                for (int i = 0; i < taster - 4; )
                {
                    if (b[i] <= 0x7F)
                        i++;
                    else if (0xC2 <= b[i + 0] && b[i + 0] <= 0xDF && 0x80 <= b[i + 1] && b[i + 1] < 0xC0)
                    {
                        i += 2;
                        isUtf8 = true;
                    }
                    else if (0xE0 <= b[i + 0] && b[i + 0] <= 0xEF && 0x80 <= b[i + 1] && b[i + 1] < 0xC0 && 0x80 <= b[i + 2] && b[i + 2] < 0xC0)
                    {
                        i += 3;
                        isUtf8 = true;
                    }
                    else if (0xF0 <= b[i + 0] && b[i + 0] <= 0xF4 && 0x80 <= b[i + 1] && b[i + 1] < 0xC0 && 0x80 <= b[i + 2] && b[i + 2] < 0xC0 && 0x80 <= b[i + 3] && b[i + 3] < 0xC0)
                    {
                        i += 4;
                        isUtf8 = true;
                    }
                    else
                    {
                        isUtf8 = false;
                        break;
                    }
                }
                
                // On a match the whole buffer is decoded, not only the inspected part.
                if (isUtf8)
                {
                    text = Encoding.UTF8.GetString(b);
                    return Encoding.UTF8;
                }

            }
            { // --- UTF16 WITHOUT BOM --- http://www.unicode.org/reports/tr19/#Charset_Detection -- result was NOT what I expected though
                // K is compared with the zero count divided by taster, which covers all inspected
                // bytes, while only every other byte is counted. For example, 20 bytes with 3
                // zeros at even offsets give 0.15 and select big-endian UTF-16.
                double K = 0.10 /*10% tj <1.0 to tune*/;

                int cNulls = 0;
                // A zero in the buffer's last byte is not counted. Big-endian is tested first, so
                // if both halves pass the threshold, the even offsets win.
                for (int i = 0; i < taster; i += 2)
                    if (b[i] == 0 && i != b.Length - 1)
                        cNulls++;
                
                if ((double)cNulls / (double)taster > K) // most chars are in the second location => Big Endian
                {
                    text = Encoding.BigEndianUnicode.GetString(b);
                    return Encoding.BigEndianUnicode;
                }

                cNulls = 0;
                for (int i = 1; i < taster; i += 2)
                    if (b[i] == 0 && i != b.Length - 1)
                        cNulls++;

                if ((double)cNulls / (double)taster > K) // most chars are in the second location => Little Endian
                {
                    text = Encoding.Unicode.GetString(b);
                    return Encoding.Unicode;
                }
            }

            { // --- UTF8Encoding aka UTF8W --- with extra text before the BOM
                // taster - 9 keeps b[i + 8] inside the inspected range for the nine-byte encoding=
                // match; both keywords match ASCII letters in either case.
                for (int i = 0; i < taster-9; i++)
                {
                    if (((   (b[i + 0] == 'c' || b[i + 0] == 'C') && (b[i + 1] == 'h' || b[i + 1] == 'H') && (b[i + 2] == 'a' || b[i + 2] == 'A') && (b[i + 3] == 'r' || b[i + 3] == 'R') && (b[i + 4] == 's' || b[i + 4] == 'S') && (b[i + 5] == 'e' || b[i + 5] == 'E') && (b[i + 6] == 't' || b[i + 6] == 'T') && b[i+7] == '=')
                        || (     (b[i + 0] == 'e' || b[i + 0] == 'E') && (b[i + 1] == 'n' || b[i + 1] == 'N') && (b[i + 2] == 'c' || b[i + 2] == 'C') && (b[i + 3] == 'o' || b[i + 3] == 'O') && (b[i + 4] == 'd' || b[i + 4] == 'D') && (b[i + 5] == 'i' || b[i + 5] == 'I') && (b[i + 6] == 'n' || b[i + 6] == 'N') && (b[i + 7] == 'g' || b[i + 7] == 'G')                        && b[i + 8] == '=')))
                    {
                        // Skips the keyword and its '=' (8 bytes for charset=, 9 for encoding=),
                        // then one optional quote.
                        if (b[i + 0] == 'c' || b[i + 0] == 'C')
                            i += 8;
                        else
                            i += 9;
                        if (b[i] == '"' || b[i] == '\'')
                            ++i;
                        int start = i;
                        // The name runs over ASCII letters, digits, '_' and '-' and stops at
                        // taster, so charset="utf-8" yields utf-8.
                        while (i < taster && (
                                 b[i] == 0x5F || b[i] == '-' || (0x30 <= b[i] && b[i] <= 0x39) ||
                                (0x61 <= b[i] && b[i] <= 0x7A) || (0x41 <= b[i] && b[i] <= 0x5A)))
                            ++i;
                        byte[] charSet = new Byte[i - start];
                        
                        System.Array.Copy(b, start, charSet, 0, i - start);

                        // Only the first keyword found is used. A known name returns its decoding
                        // of the whole buffer. An unknown name makes GetEncoding throw, and the
                        // catch breaks out to the default case.
                        try
                        {
                            string strCharSet = Encoding.ASCII.GetString(charSet);
                            text = Encoding.GetEncoding(strCharSet).GetString(b);
                            return Encoding.GetEncoding(strCharSet);
                        }
                        catch
                        {
                            break;
                        }
                    }
                }
            }

	        // --- default case ---
            text = Encoding.Default.GetString(b);
            // Encoding.Default covers pure ASCII, failed charset lookups and anything else no
            // earlier test matched.
            return Encoding.Default;
        }



    }
}
