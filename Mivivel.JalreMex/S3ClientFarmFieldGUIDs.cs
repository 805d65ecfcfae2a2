/*
 * Reads and writes a record of client, farm and field GUID text. InitWithData fills the three
 * properties from the record's data part. Write serializes them with a header and an XOR checksum,
 * and IsEmpty reports whether none of the three is set.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;

namespace Mivivel.JalreMex
{
    /// <summary>
    /// Three 37-byte zero-padded GUID text fields after the 4-byte header: 4 + 3 * 37 = 115.
    /// </summary>
    class S3ClientFarmFieldGUIDs : S3Record
    {
        public string ClientGUID { get; set; }
        public string FarmGUID { get; set; }
        public string FieldGUID { get; set; }

        public S3ClientFarmFieldGUIDs()
        {
            m_bFixedLength = 115; // This is a fixed length record
        }

        public override void InitWithData(byte bType, BinaryReader br, int nTimeZoneOffset)
        {
            m_bType = bType;
            // The three 37-character reads run in file order: client, then farm, then field.
            ClientGUID = S3Service.ExtractAsciiZ(br.ReadChars(37));
            FarmGUID = S3Service.ExtractAsciiZ(br.ReadChars(37));
            FieldGUID = S3Service.ExtractAsciiZ(br.ReadChars(37));
        }

        public void Write(BinaryWriter bw)
        {
            // Null GUIDs are written as empty, zero-filled fields.
            if (ClientGUID == null)
            {
                ClientGUID = string.Empty;
            }
            if (FarmGUID == null)
            {
                FarmGUID = string.Empty;
            }
            if (FieldGUID == null)
            {
                FieldGUID = string.Empty;
            }

            // A fresh list on each call keeps repeated Write calls from piling up bytes of earlier
            // writes.
            m_ChecksumBytes = new List<byte>();

            ToByteList(StartFlag);
            ToByteList(m_bFixedLength);
            // Type 209 and length 115 are written from constants, whatever was read into this
            // instance.
            ToByteList(RECORD_TYPE_CFF_GUID);
            // Only reserves index 3; RecalculateChecksum overwrites it before anything reaches the
            // stream.
            ToByteList(m_bChecksum);
            ToByteList(ClientGUID, 37, true, Encoding.UTF8);
            ToByteList(FarmGUID, 37, true, Encoding.UTF8);
            ToByteList(FieldGUID, 37, true, Encoding.UTF8);

            RecalculateChecksum();
            bw.Write(m_ChecksumBytes.ToArray());
        }

        /// <summary>
        /// True on a new instance, and still true after Write, which turns null GUIDs into empty
        /// strings.
        /// </summary>
        public bool IsEmpty()
        {
            return (String.IsNullOrEmpty(ClientGUID) && 
                    String.IsNullOrEmpty(FarmGUID) && 
                    String.IsNullOrEmpty(FieldGUID));
        }

        public override string ToString()
        {
            return string.Format("{0} [ClientGUID:{1}; FarmGUID:{2}; FieldGUID:{3}]",
                                 base.ToString(), ClientGUID, FarmGUID, FieldGUID);
        }
    }
}
