/*
 * Collects per-file statistics and error file names while S3 files are converted, then renders
 * them as delimited strings. AddFile must register a file first, because every Set/Add method
 * looks the file up and silently does nothing for an unknown name. Entries are ProtokollInfo
 * structs held by value in m_Files, so each setter reads a copy, changes it and writes it back
 * under the same key. GetFileProtokoll joins all entries with ';' and the fields inside an entry
 * with '|', while GetErrorFiles joins the error file names with '|'.
 */
using Mivivel.General;
using log4net;
using System;
using System.Collections.Generic;
using System.IO;

namespace Mivivel.JalreMex
{
    internal class S3toISOConverterProtokoll
    {
        private static readonly ILog log = AcLogManager.GetLogger(typeof(S3toISOConverterProtokoll));
        /// <summary>
        /// Keyed by the name passed to AddFile; the order of entries in GetFileProtokoll follows
        /// Dictionary enumeration.
        /// </summary>
        private Dictionary<string, ProtokollInfo> m_Files;
        private List<string> m_ErrorFiles;
        /// <summary>
        /// Record type names gathered by SetRecordCount, created on first use and kept across calls
        /// and files, so it only grows over the object's life.
        /// </summary>
        private List<string> m_RecordTypes;

        public S3toISOConverterProtokoll()
        {
            m_Files = new Dictionary<string, ProtokollInfo>();
            m_ErrorFiles = new List<string>();
        }

        /// <summary>
        /// Joins names with '|', e.g. "a" and "b" give "a|b"; an empty list gives an empty string.
        /// </summary>
        public string GetErrorFiles()
        {
            string returnValue = string.Empty;
            foreach(string file in m_ErrorFiles)
            {
                if(returnValue == string.Empty)
                {
                    returnValue = file;
                }
                else
                {
                    returnValue = returnValue + "|" + file;
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Produces one entry per registered file, e.g. "f.s3|v|1|2|f.bin|10|0|3|1|4,7", with ';'
        /// between entries; a null string field renders as empty text.
        /// </summary>
        public string GetFileProtokoll()
        {
            string returnValue = string.Empty;
            foreach(KeyValuePair<string, ProtokollInfo> file in m_Files)
            {
                if(returnValue == string.Empty)
                {
                    AddFileProtokoll(ref returnValue, file.Key, file.Value, true);
                }
                else
                {
                    AddFileProtokoll(ref returnValue, file.Key, file.Value, false);
                }
            }

            return returnValue;
        }

        /// <summary>
        /// The order of these calls fixes the field layout: file, version, boundary count, guidance
        /// line count, bin file, position records, error records, markers, comment allocations,
        /// record types.
        /// </summary>
        private void AddFileProtokoll(ref string returnString, string file, ProtokollInfo protokollInfo, bool isFirst)
        {
            if (!isFirst)
                returnString = returnString + ";";
            returnString = returnString + file;
            AddParameter(ref  returnString, protokollInfo.OutbackVersion);
            AddParameter(ref returnString, Convert.ToString(protokollInfo.FieldBoundary));
            AddParameter(ref returnString, Convert.ToString(protokollInfo.GuidanceLine));
            AddParameter(ref returnString, protokollInfo.BinFile);
            AddParameter(ref returnString, Convert.ToString(protokollInfo.PositionRecordCount));
            AddParameter(ref returnString, Convert.ToString(protokollInfo.ErrorRecordCount));
            AddParameter(ref returnString, Convert.ToString(protokollInfo.MarkerCount));
            AddParameter(ref returnString, Convert.ToString(protokollInfo.CommentAllocationCount));
            AddParameter(ref returnString, protokollInfo.RecordTypes);
        }

        private void AddParameter(ref string returnValue, string parameter)
        {
            returnValue = returnValue + "|" + parameter ;
        }

        public void AddFile(string file)
        {
            // Dictionary.Add throws ArgumentException when the same file is registered twice; a
            // new entry starts with null strings and zero counts.
            m_Files.Add(file, new ProtokollInfo());
        }

        public void AddErrorFile(string file)
        {
            if(m_ErrorFiles == null)
            {
                m_ErrorFiles = new List<string>();
                return;
            }

            m_ErrorFiles.Add(file);
        }

        public void SetVersion(string file, string s3Version)
        {
            ProtokollInfo protokollInfo;
            if(m_Files.TryGetValue(file, out protokollInfo))
            {
                protokollInfo.OutbackVersion = s3Version;
                // Needed because ProtokollInfo is a struct and TryGetValue returns a copy; without
                // this write-back the change is lost. The other setters follow the same pattern.
                m_Files[file] = protokollInfo;
            }
        }

        public void SetGuidanceLineCount(string file, int count)
        {
            ProtokollInfo protokollInfo;
            if (m_Files.TryGetValue(file, out protokollInfo))
            {
                protokollInfo.GuidanceLine = count;
                m_Files[file] = protokollInfo;
            }
        }

        public void SetFieldBoundaryCount(string file, int count)
        {
            ProtokollInfo protokollInfo;
            if (m_Files.TryGetValue(file, out protokollInfo))
            {
                protokollInfo.FieldBoundary = count;
                m_Files[file] = protokollInfo;
            }
        }

        public void SetRecordCount(string file, List<S3Record> records)
        {
            if(m_RecordTypes == null)
            {
                m_RecordTypes = new List<string>();
            }

            ProtokollInfo protokollInfo;
            if (m_Files.TryGetValue(file, out protokollInfo))
            {
                // Adds each record's type as text in first-seen order, skipping types already in
                // the shared list.
                foreach(S3RecordBase r in records)
                {
                    if(!m_RecordTypes.Contains(Convert.ToString(r.RecordType)))
                    {
                        m_RecordTypes.Add(Convert.ToString(r.RecordType));
                    }
                }

                // Appends the whole shared list, including types seen for earlier files, to this
                // file's RecordTypes with commas; calling again for the same file appends the list
                // once more.
                foreach(string i in m_RecordTypes)
                {
                    if(protokollInfo.RecordTypes == null) {
                        protokollInfo.RecordTypes = i;
                    }
                    else
                    {
                        protokollInfo.RecordTypes = protokollInfo.RecordTypes + "," + i;
                    }
                }
                m_Files[file] = protokollInfo;
            }
        }

        public void AddBinFileInfo(string file, string binFile, int positionRecordCount, long errorCount)
        {
            ProtokollInfo protokollInfo;
            if (m_Files.TryGetValue(file, out protokollInfo))
            {
                // Keeps only the file name, e.g. "C:\out\f.bin" becomes "f.bin".
                protokollInfo.BinFile = Path.GetFileName(binFile);
                protokollInfo.PositionRecordCount = positionRecordCount;
                protokollInfo.ErrorRecordCount = errorCount;
                m_Files[file] = protokollInfo;
            }
        }

        public void AddMarkerInfo(string file, int markerCount, int CommentAllocationCount)
        {
            ProtokollInfo protokollInfo;
            if (m_Files.TryGetValue(file, out protokollInfo))
            {
                protokollInfo.MarkerCount = markerCount;
                protokollInfo.CommentAllocationCount = CommentAllocationCount;
                m_Files[file] = protokollInfo;
            }
        }


        /// <summary>
        /// A value type, so every copy taken from m_Files must be stored back to take effect.
        /// </summary>
        private struct ProtokollInfo
        {
            public string OutbackVersion;
            public int FieldBoundary;
            public int GuidanceLine;
            public string BinFile;
            public long PositionRecordCount;
            public long ErrorRecordCount;
            public int MarkerCount;
            public int CommentAllocationCount;
            public string RecordTypes;
        }
    }
}
