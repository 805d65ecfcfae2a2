/*
 * Records, per converted file name, the master data and the counts of field boundaries, guidance
 * lines and markers, and flattens them into one protocol string. A file must first be registered
 * with AddFile. Each setter then changes only its own fields and does nothing for a file that was
 * never added. GetFileProtokoll walks all entries and joins them with ';'. Each entry is the file
 * name followed by nine '|'-prefixed values.
 */
using System;
using System.Collections.Generic;
using Mivivel.General;
using log4net;

namespace Mivivel.JalreMex
{
    class ISOToS3ConverterProtokoll
    {
        //dictionary: FileName => protocol info of the file
        private Dictionary<string, ProtokollInfo> m_Files;

        /// <summary>
        /// A struct, so every read from m_Files yields a copy. The setters below must write the
        /// changed copy back into the dictionary or the change is lost. A fresh instance has null
        /// strings and zero counts.
        /// </summary>
        struct ProtokollInfo
        {
            public string Device;
            public string Worker;
            public string CulturePractice;
            public string Farm;
            public string Partfield;
            public string CropType;            

            public int FieldBoundary;
            public int GuidanceLine;
            public int Marker;
        }

        public ISOToS3ConverterProtokoll()
        {
            m_Files = new Dictionary<string, ProtokollInfo>();
        }

        public string GetFileProtokoll()
        {
            string returnValue = String.Empty;
            foreach (KeyValuePair<string, ProtokollInfo> pairFile in m_Files)
            {
                // Each entry starts with its file name and at least nine '|' characters, so
                // returnValue is empty only before the first entry. That first entry alone goes
                // without a leading ';'. Entries follow the dictionary's enumeration order, and an
                // empty dictionary yields an empty string.
                if (returnValue == string.Empty)
                {
                    AddFileProtokoll(ref returnValue, pairFile.Key, pairFile.Value, true);
                }
                else
                {
                    AddFileProtokoll(ref returnValue, pairFile.Key, pairFile.Value, false);
                }
            }
            
            return returnValue;
        }

        /// <summary>
        /// The field order is fixed: the six master data strings, then the boundary, guidance line
        /// and marker counts. A file that was only added gives 'a.iso|||||||0|0|0', since null
        /// strings concatenate as empty.
        /// </summary>
        private void AddFileProtokoll(ref string returnString, string file, ProtokollInfo protokollInfo, bool isFirst)
        {
            if (!isFirst)
            {
                returnString += ";";
            }
            returnString += file;

            AddParameter(ref returnString, protokollInfo.Device);
            AddParameter(ref returnString, protokollInfo.Worker);
            AddParameter(ref returnString, protokollInfo.CulturePractice);
            AddParameter(ref returnString, protokollInfo.Farm);
            AddParameter(ref returnString, protokollInfo.Partfield);
            AddParameter(ref returnString, protokollInfo.CropType);
            AddParameter(ref returnString, Convert.ToString(protokollInfo.FieldBoundary));
            AddParameter(ref returnString, Convert.ToString(protokollInfo.GuidanceLine));
            AddParameter(ref returnString, Convert.ToString(protokollInfo.Marker));
        }

        private void AddParameter(ref string returnValue, string parameter)
        {
            returnValue += "|" + parameter;
        }

        public void AddFile(string file)
        {
            // Dictionary.Add throws an ArgumentException for a file name already present, and
            // throws for a null name.
            m_Files.Add(file, new ProtokollInfo());            
        }

        public void RemoveFile(string file)
        {
            m_Files.Remove(file);
        }

        public void SetGuidanceLineCount(string file, int count)
        {
            ProtokollInfo value;
            if (m_Files.TryGetValue(file, out value))
            {
                value.GuidanceLine = count;
                // Writes the modified struct copy back; without this the count would not be
                // stored.
                m_Files[file] = value;
            }
        }
        public void SetFieldBoundaryCount(string file, int count)
        {
            ProtokollInfo value;
            if (m_Files.TryGetValue(file, out value))
            {
                value.FieldBoundary = count;
                m_Files[file] = value;
            }
        }
        public void SetMarkerCount(string file, int count)
        {
            ProtokollInfo value;
            if (m_Files.TryGetValue(file, out value))
            {
                value.Marker = count;
                m_Files[file] = value;
            }
        }
        public void SetStammdaten(string file, string device, string worker, string culturePractice,
                                  string farm, string partfield, string cropType)
        {
            ProtokollInfo value;
            if (m_Files.TryGetValue(file, out value))
            {
                value.Device = device;              
                value.Worker = worker;              
                value.CulturePractice = culturePractice;
                value.Farm = farm;
                value.Partfield = partfield;
                value.CropType = cropType;
                
                
                // All six master data values are replaced together in the copy and stored with
                // this single write.
                m_Files[file] = value;
            }
        }

        private static readonly ILog log = AcLogManager.GetLogger(typeof(ISOToS3ConverterProtokoll));

    }
}
