/*
 * Converts an ISO XML task data file into one binary S3 template file (".tem") per task, and
 * optionally one extra template for each partfield that no task references. DoConvert reads its
 * settings from "name:value" parameter strings and loads the XML. It keeps the farm, partfield,
 * device, worker, culture practice and crop type arrays in member lists, which the naming and
 * writing methods later search by ID. For each task it chooses a file name and then calls
 * WriteTskToS3, which writes the header, job data, guidance lines, field boundary and markers in a
 * fixed order. Every file written is recorded in a protocol object, and that protocol is handed
 * back through the output parameters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Mivivel.General.VB6Interface;
using Mivivel.Iso.Xml;
using System.IO;
using System.Runtime.InteropServices;
using System.Xml.Serialization;
using static Mivivel.Iso.Xml.BasicComponents;
using System.Globalization;
using Mivivel.General;
using log4net;

namespace Mivivel.JalreMex
{
    /// <summary>
    /// Stateful converter: the counters, lists and protocol live in fields, so one instance carries
    /// its template count and protocol from one DoConvert call into the next.
    /// </summary>
    public class ISOtoS3Converter
    {
        #region Private Properties
        /// <summary>
        /// Deserialized task data; it is set only inside DoConvert, and every lookup list below is
        /// filled from it.
        /// </summary>
        private Mivivel.Iso.Xml.BasicComponents.IsoBusXml m_isoBusXML;

        private string m_DestinationDirectory;
        /// <summary>
        /// Running template number, incremented before each file name is generated. It is used as
        /// the two-digit suffix in date-based names and is never reset.
        /// </summary>
        private int m_TemplateCount;
        /// <summary>
        /// When not zero, field names are built as PartfieldCode, a space, then
        /// PartfieldDesignator, both in file names and in the job info.
        /// </summary>
        private int m_WriteFieldNumber;
        /// <summary>
        /// Callback handle for progress reporting; zero means no progress is reported.
        /// </summary>
        private uint m_CallbackPrg;
        private Mivivel.General.VB6Interface.Progress m_progressBar;
        private string m_DatasetName;
        private string m_DatasetGUID;
        private string m_AirStarVersion;
        /// <summary>
        /// Bit set parsed from the WriteFlags parameter. DoConvert always makes sure one of the two
        /// Unicode bits is set.
        /// </summary>
        private S3WriteFlags m_S3WriteFlags;
        private double m_ABContourDistMax_M;  // in ISO Version 2.2 points in linestring may be farther apart than one meter
        private double m_BoundaryDistMax_M;   // (was required to be less than 1 m in Version 1.0)
        private List<DVC> m_DeviceList;
        private List<WKR> m_WorkerList;
        private List<CPC> m_CulturePracticeList;
        private List<FRM> m_FarmList;
        private List<PFD> m_PartfieldList;
        private List<CTP> m_CropTypeList;

        /// <summary>
        /// Compared against the literal "{{S10}}" in generateJobFileName2or3 to choose longer
        /// name-part limits.
        /// </summary>
        private string m_UserFormatKey = "";

        #endregion

        #region Public Constructors
        /// <summary>
        /// Created once per instance, so files from several DoConvert calls accumulate in the same
        /// protocol.
        /// </summary>
        ISOToS3ConverterProtokoll m_ISOtoS3Protokoll;
        public ISOtoS3Converter()
        {
            m_ISOtoS3Protokoll = new ISOToS3ConverterProtokoll();
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Entry point: paramsIn holds "Name:Value" entries, and paramsOut is rewritten in place
        /// with a FileProtokoll entry. Errors are logged and never rethrown, so callers must
        /// inspect the returned protocol to see which files exist.
        /// </summary>
        public void DoConvert(string[] paramsIn, string[] paramsOut)
        {
            Parameters paramIn = new Parameters(ref paramsIn, ":");
            Parameters paramOut = new Parameters(ref paramsOut, ":");

            try
            {
                //External Parameters
                string taskData = string.Empty;
                // Selects the naming scheme. Values 2 and 3 build names from master data, and any
                // other value gives date-based names.
                int namingAlgo = 0;

                //ParametersIn
                paramIn.ParseValue("Taskdata", ref taskData);
                // The destination directory must be set before any file is written. Path.Combine
                // and File.Exists in the naming methods use it directly.
                paramIn.ParseValue("DestDir", ref m_DestinationDirectory);
                paramIn.ParseValue("CCWriteFieldNumber", ref m_WriteFieldNumber);
                paramIn.ParseValue("PrgCb", ref m_CallbackPrg);
                paramIn.ParseValue("DatasetName", ref m_DatasetName);
                paramIn.ParseValue("DatasetGUID", ref m_DatasetGUID);


                // ParseValue returns false when the entry is missing, which makes algorithm 2 the
                // default.
                if (!paramIn.ParseValue("NamingAlgo", ref namingAlgo))
                    namingAlgo = 2;

                // A missing AirStarVersion falls back to the literal shown. The value is written
                // as ASCII into the header of every file.
                if (!paramIn.ParseValue("AirStarVersion", ref m_AirStarVersion))
                    m_AirStarVersion = "3.61";

                int writeFlags = 0;
                paramIn.ParseValue("WriteFlags", ref writeFlags);
                // Example: WriteFlags 17 (0x11) gives UseLegacyMarker60 plus AutoCreateTemplates,
                // and the check below then adds UnicodeIsUTF8.
                m_S3WriteFlags = (S3WriteFlags)writeFlags;

                // If neither UTF16 nor UTF8 is requested, UTF8 is forced, because every marker and
                // node write passes only the UTF8 bit.
                if ((m_S3WriteFlags & (S3WriteFlags.UnicodeIsUTF16 | S3WriteFlags.UnicodeIsUTF8)) == 0)
                {
                    m_S3WriteFlags |= S3WriteFlags.UnicodeIsUTF8;
                }

                // Both distances stay 0 unless given, and 0 turns off point interpolation in
                // WriteGuidanceLines and WriteFieldBoundary.
                paramIn.ParseValue("ABContourDistMax_M", ref m_ABContourDistMax_M);
                paramIn.ParseValue("BoundaryDistMax_M", ref m_BoundaryDistMax_M);
                paramIn.ParseValue("UserFormatKey", ref m_UserFormatKey);

                //Read File 
                // Parsing failure throws into the catch below; the file protocol is still returned
                // from the finally block, possibly empty.
                m_isoBusXML = (IsoBusXml)XMLBasics.fromXMLFile(taskData, typeof(IsoBusXml));

                //Transfer to List
                if (m_isoBusXML.Farm != null)
                    m_FarmList = m_isoBusXML.Farm.ToList();

                // Each list stays null when its XML array is absent. Every consumer checks for
                // null before calling Find.
                if (m_isoBusXML.Partfield != null)
                    m_PartfieldList = m_isoBusXML.Partfield.ToList();

                if (m_isoBusXML.Device != null)
                    m_DeviceList = m_isoBusXML.Device.ToList();

                if (m_isoBusXML.Worker != null)
                    m_WorkerList = m_isoBusXML.Worker.ToList();

                if (m_isoBusXML.CulturePractice != null)
                    m_CulturePracticeList = m_isoBusXML.CulturePractice.ToList();

                if (m_isoBusXML.CropType != null)
                    m_CropTypeList = m_isoBusXML.CropType.ToList();

                // prg_part is the percentage that each task adds. With 3 tasks it is 33.33, and
                // the rounded progress goes 33, 67, 100.
                double prg_part = 0;
                double prg_current = 0;
                // Progress is created only with a callback handle and at least one task.
                // Auto-created templates do not move it.
                if ((m_CallbackPrg != 0) && (m_isoBusXML.Task != null) && (m_isoBusXML.Task.Count() > 0))
                {
                    m_progressBar = new Progress();
                    m_progressBar.prgSetProgressFunction(m_CallbackPrg);

                    prg_part = 100d / m_isoBusXML.Task.Count();
                    m_progressBar.prgSetProgress(0, 0);
                }

                // Collects the partfield IDs of the real tasks, so auto-creation can skip
                // partfields that already got a template.
                List<string> templatePartfieldList = new List<string>();
                if (m_isoBusXML.Task != null)
                {
                    foreach (TSK xTsk in m_isoBusXML.Task)
                    {
                        // The count is increased before naming, so the first template gets number
                        // 1 in date-based names.
                        m_TemplateCount = m_TemplateCount + 1;
                        string destFile = generateJobFileNameEx(namingAlgo, xTsk);
                        this.WriteTskToS3(xTsk, Path.Combine(m_DestinationDirectory, destFile));

                        // The ID is recorded whether or not WriteTskToS3 succeeded, because that
                        // method reports failure only by logging.
                        if (!string.IsNullOrEmpty(xTsk.PartfieldIdRef))
                        {
                            templatePartfieldList.Add(xTsk.PartfieldIdRef);
                        }

                        if (m_progressBar != null)
                        {
                            prg_current = prg_current + prg_part;
                            m_progressBar.prgSetProgress((int)Math.Round(prg_current), 0);
                        }

                    }
                }

                // Auto-creation runs only with the AutoCreateTemplates bit (0x10) and only after
                // every real task has been written.
                if (((m_S3WriteFlags & S3WriteFlags.AutoCreateTemplates) != 0)
                    && (m_isoBusXML.Partfield != null))
                {
                    foreach (PFD pfdX in m_isoBusXML.Partfield)
                    {
                        // A partfield without an ID cannot be linked to a task and is skipped.
                        if (string.IsNullOrEmpty(pfdX.PartfieldID)) continue;

                        // The comparison ignores case, so a task reference "pfd1" covers partfield
                        // "PFD1".
                        if (templatePartfieldList.Exists((id) => id.Equals(pfdX.PartfieldID, StringComparison.InvariantCultureIgnoreCase)))
                            continue;

                        // Only partfields with at least one linestring or polygon get a template,
                        // because otherwise there would be no guidance line or boundary to write.
                        if (((pfdX.Linestring == null) || (pfdX.Linestring.Length == 0))
                            && ((pfdX.Polygon == null) || (pfdX.Polygon.Length == 0)))
                            continue;

                        //create new task
                        TSK tsk = new TSK();
                        // Every auto-created task shares this fixed ID and designator. It is used
                        // only to build the name and contents of this one file.
                        tsk.TaskID = "TSK9999";
                        tsk.TaskDesignator = "Autocreated";
                        tsk.TaskStatus = TSKG.Initial;
                        tsk.PartfieldIdRef = pfdX.PartfieldID;
                        if (!string.IsNullOrEmpty(pfdX.FarmIdRef))
                        {
                            tsk.FarmIdRef = pfdX.FarmIdRef;
                        }
                        if (!string.IsNullOrEmpty(pfdX.CustomerIdRef))
                        {
                            tsk.CustomerIdRef = pfdX.CustomerIdRef;
                        }

                        m_TemplateCount = m_TemplateCount + 1;
                        string fileName = generateJobFileNameEx(namingAlgo, tsk);
                        this.WriteTskToS3(tsk, Path.Combine(m_DestinationDirectory, fileName));
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions from parsing or the task loops end the conversion, but files already
                // written stay on disk and in the protocol.
                log.Error("In: ISOtoS3Converter/DoConvert :" + ex.ToString());
            }
            finally
            {
                // Runs even after a failure, so the caller always gets a FileProtokoll entry,
                // which may be empty.
                paramOut.SetValue("FileProtokoll", m_ISOtoS3Protokoll.GetFileProtokoll());
                paramOut.CopyToArray(ref paramsOut, ":");

                // Resets the progress display to zero when the conversion ends.
                if (m_progressBar != null) m_progressBar.prgSetProgress(0, 0);
            }
        }

        /// <summary>
        /// Dispatches on the naming algorithm. The result is a bare file name, which the caller
        /// combines with m_DestinationDirectory.
        /// </summary>
        private string generateJobFileNameEx(int namingAlgo, TSK tskA)
        {
            string filename;

            switch (namingAlgo)
            {
                case 2:
                case 3:
                    filename = generateJobFileName2or3(m_TemplateCount, namingAlgo, tskA, m_UserFormatKey);
                    break;
                default:
                    filename = generateJobFileName(m_TemplateCount);
                    break;
            }

            return filename;
        }

        /// <summary>
        /// Builds a name from master data, in the order customer name, field name, company name,
        /// each joined with "_". Which names are used depends on isFenralor. The method falls back
        /// to the date-based name when nothing usable remains.
        /// </summary>
        private string generateJobFileName2or3(int templateCount, int algorithm, TSK tsk, string userFormatKey)
        {
            #region Danish or Fenralor application
            // Element 0 of the command-line arguments is the running program's path. Only its file
            // name is compared, case-insensitively.
            string myExe = Environment.GetCommandLineArgs()[0];
            myExe = Path.GetFileName(myExe);
            bool isFenralor = (myExe.IndexOf("Agm_X.exe", StringComparison.OrdinalIgnoreCase) >= 0);

            string companyName = "";
            string customerName = "";
            if (isFenralor)
            {
                // With isFenralor, the company name is the designator of the task's first
                // allocated device.
                if ((tsk.DeviceAllocation != null)
                    && (tsk.DeviceAllocation.Count() > 0)
                    && (m_DeviceList != null)
                    && (m_DeviceList.Count > 0))
                {
                    DVC dvc = m_DeviceList.Find((dvcX) => { return dvcX.DeviceID == tsk.DeviceAllocation[0].DeviceIdRef; });
                    if (dvc != null)
                    {
                        companyName = dvc.DeviceDesignator;
                    }
                }
            }
            else
            {
                //Get CulturePractice
                if ((tsk.OperTechPractise != null) && (m_CulturePracticeList != null))
                {
                    // Otherwise, the customer name comes from the culture practice that the task's
                    // first OperTechPractise entry refers to.
                    CPC cpc = m_CulturePracticeList.Find((cpcX) => { return cpcX.CulturePracticeID == tsk.OperTechPractise[0].CulturePracticeIdRef; });

                    if (cpc != null)
                    {
                        customerName = cpc.CulturePracticeDesignator;
                    }
                }
            }

            // Found by exact, case-sensitive ID match. The field number prefix follows
            // m_WriteFieldNumber, as in WriteTskToS3.
            string fieldName = "";
            if ((tsk.PartfieldIdRef != null) && (m_PartfieldList != null))
            {
                //Get Partfield
                PFD tmppfd = m_PartfieldList.Find((pfdX) => { return pfdX.PartfieldID == tsk.PartfieldIdRef; });
                if (tmppfd != null)
                {
                    if (m_WriteFieldNumber != 0)
                    {
                        fieldName = tmppfd.PartfieldCode + " " + tmppfd.PartfieldDesignator;
                    }
                    else
                    {
                        fieldName = tmppfd.PartfieldDesignator;
                    }
                }
            }

            // Default limits are 12, 7 and 20 characters; the S10 format key raises them to 19, 10
            // and 30. The variable names do not match how they are used below: the "FieldName"
            // limit also applies when only one name is present.
            int maxLengthOfCompanyName = 12;
            int maxLengthOfCustomerName = 7;
            int maxLengthOfFieldName = 20;
            if (userFormatKey == "{{S10}}")
            {
                maxLengthOfCompanyName = 19;
                maxLengthOfCustomerName = 10;
                maxLengthOfFieldName = 30;
            }

            // Algorithm 3 keeps only the field name whenever one exists. The field name is then
            // the single part and gets the longer limit.
            if ((algorithm == 3) && (fieldName.Length > 0))
            {
                customerName = "";
                companyName = "";
            }

            //prepare filename with max allowed lengths

            if (isFenralor)
            {
                // Here the field name is cut to the company limit and the company name to the
                // customer limit. For example, "Big Tractor Unit 7" becomes "Big_Tractor_" when a
                // field name is also present.
                customerName = "";  //must not be set for Fenralor System (see algorithm3) 

                if (string.IsNullOrEmpty(fieldName) || string.IsNullOrEmpty(companyName))
                {
                    fieldName = prepareFileNamePart2(fieldName, maxLengthOfFieldName);
                    companyName = prepareFileNamePart2(companyName, maxLengthOfFieldName);
                }
                else
                {
                    fieldName = prepareFileNamePart2(fieldName, maxLengthOfCompanyName);
                    companyName = prepareFileNamePart2(companyName, maxLengthOfCustomerName);
                }
            }
            else
            {
                // Example without isFenralor: customer "Spray" and field "North Field" are both
                // present, so they are cut to 7 and 12 characters and give "Spray_North_Field".
                companyName = "";  //must not be set for Danish System (see algorithm3) 

                if (string.IsNullOrEmpty(customerName) || string.IsNullOrEmpty(fieldName))
                {
                    // With only one part present, that part may use the full field-name length,
                    // because it is the whole job name.
                    customerName = prepareFileNamePart2(customerName, maxLengthOfFieldName);
                    fieldName = prepareFileNamePart2(fieldName, maxLengthOfFieldName);
                }
                else
                {
                    customerName = prepareFileNamePart2(customerName, maxLengthOfCustomerName);
                    fieldName = prepareFileNamePart2(fieldName, maxLengthOfCompanyName);
                }
            }

            // prepareFileNamePart2 returns null for empty input, so these IsNullOrEmpty checks
            // also skip parts that were never set.
            string jobName = customerName;
            if (!string.IsNullOrEmpty(fieldName))
            {
                if (string.IsNullOrEmpty(jobName))
                {
                    jobName = fieldName;
                }
                else
                {
                    jobName = jobName + "_" + fieldName;
                }
            }

            if (!string.IsNullOrEmpty(companyName))
            {
                if (string.IsNullOrEmpty(jobName))
                {
                    jobName = companyName;
                }
                else
                {
                    jobName = jobName + "_" + companyName;
                }
            }

            // All parts are empty, for example when no partfield is found and no device or culture
            // practice matches, so the date-based name is used instead.
            if (string.IsNullOrEmpty(jobName))
            {
                return generateJobFileName(templateCount);
            }

            // Tries "name.tem" first, then "name_2.tem", "name_3.tem" and so on, until no file
            // with that name exists in the destination directory.
            int testFilesExtension = 0;
            string destFile;
            do
            {
                testFilesExtension++;
                if (testFilesExtension <= 1)
                {
                    destFile = jobName + ".tem";
                }
                else
                {
                    destFile = jobName + string.Format("_{0}.tem", testFilesExtension);
                }
            }
            while (File.Exists(Path.Combine(m_DestinationDirectory, destFile)));

            return destFile;
            #endregion
        }

        /// <summary>
        /// Cleans one name part. Diacritics are removed and "ß" becomes "ss". Every character other
        /// than ASCII letters, digits, "_" and "-" becomes "_", runs of "_" collapse to one, and
        /// the result is cut to maxLength. Empty input gives null.
        /// </summary>
        private string prepareFileNamePart2(string fileNamePart, int maxLength)
        {
            if (string.IsNullOrEmpty(fileNamePart)) return null;

            // Trimming happens before the replacement, so an inner or trailing symbol can still
            // leave a trailing "_". For example, "Nord Feld (2)" becomes "Nord_Feld_2_".
            fileNamePart = removeDiacritics(fileNamePart).Trim();
            // "ß" does not decompose under FormD, so removeDiacritics keeps it, and it is replaced
            // here explicitly.
            fileNamePart = fileNamePart.Replace("ß", "ss");

            string r = "";
            bool charIsUnderscore = false;
            for (int i = 0; i < fileNamePart.Length; i++)
            {
                char c = fileNamePart[i];

                bool charIsValid;
                if      (('A' <= c) && (c <= 'Z')) charIsValid = true;
                else if (('a' <= c) && (c <= 'z')) charIsValid = true;
                else if (('0' <= c) && (c <= '9')) charIsValid = true;
                else if (c == '_') charIsValid = true;
                else if (c == '-') charIsValid = true;
                else charIsValid = false;

                // Characters that are not allowed become "_", which then goes through the same
                // collapsing rule as a real underscore.
                if (!charIsValid) c = '_';

                if (c == '_')
                {
                    // charIsUnderscore remembers whether the last character appended was "_", so a
                    // second one in a row is dropped.
                    if (!charIsUnderscore)
                    {
                        r = r + c;
                        charIsUnderscore = true;
                    }
                }
                else
                {
                    r = r + c;
                    charIsUnderscore = false;
                }
            }

            // Truncation happens after cleaning and may cut through a word or end on "_".
            if (r.Length > maxLength)
            {
                return r.Substring(0, maxLength);
            }

            return r;
        }

        /// <summary>
        /// Another cleaner that keeps more characters. Spaces and dots become "_", brackets become
        /// parentheses, and ";", "=", "," and characters invalid in file names are turned into
        /// separators. Empty input gives null.
        /// </summary>
        private string prepareFileNamePart1(string fileNamePart, int maxLength)
        {
            if (string.IsNullOrEmpty(fileNamePart)) return null;

            fileNamePart = removeDiacritics(fileNamePart).Trim();
            fileNamePart = fileNamePart.Replace("ß", "ss");

            fileNamePart = fileNamePart.Replace(' ', '_');
            fileNamePart = fileNamePart.Replace('.', '_');
            fileNamePart = fileNamePart.Replace('[', '(');
            fileNamePart = fileNamePart.Replace(']', ')');

            //Replace invalid characters in filenames
            char[] charsToRemove = new char[] { ';', '=', ',' };
            // Splitting with RemoveEmptyEntries and joining with "_" also drops leading and
            // trailing separators and merges adjacent ones. For example, "a;;b," becomes "a_b".
            fileNamePart = string.Join("_", fileNamePart.Split(charsToRemove, StringSplitOptions.RemoveEmptyEntries));

            //Replace invalid characters in filenames
            char[] charsToRemove_2 = Path.GetInvalidFileNameChars();
            fileNamePart = string.Join("_", fileNamePart.Split(charsToRemove_2, StringSplitOptions.RemoveEmptyEntries));

            // A single Replace can leave "__" behind when three or more underscores meet, so the
            // loop repeats until none are left.
            while (fileNamePart.IndexOf("__") >= 0)
            {
                fileNamePart = fileNamePart.Replace("__", "_");
            }

            if (fileNamePart.Length > maxLength)
            {
                fileNamePart = fileNamePart.Substring(0, maxLength);
            }

            return fileNamePart;
        }

        /// <summary>
        /// Date-based name: today's date as yyMMdd followed by the count with at least two digits,
        /// for example template 3 gives yyMMdd03.tem.
        /// </summary>
        private string generateJobFileName(int templateCount)
        {
            String destFile = DateTime.Today.ToString("yyMMdd") + string.Format("{0:00}", templateCount) + ".tem"; ;
            // On a name clash the counter restarts at 1, not at templateCount. It counts up to the
            // first free name, so the number can differ from the template number.
            if (System.IO.File.Exists(Path.Combine(m_DestinationDirectory, destFile)))
            {
                int testFilesExtension = 0;

                while (System.IO.File.Exists(Path.Combine(m_DestinationDirectory, destFile)))
                {
                    testFilesExtension++;
                    destFile = DateTime.Today.ToString("yyMMdd") + string.Format("{0:00}", testFilesExtension) + ".tem";
                }
            }
            return destFile;
        }

        /// <summary>
        /// Writes one complete template to s3File, in this order: header and statistics, job info,
        /// job filter, optional GUIDs, eight sub-area records, notes, guidance lines, field
        /// boundary, markers. Every section is written to the same BinaryWriter, so the order of
        /// these calls defines the file layout.
        /// </summary>
        private void WriteTskToS3(TSK tsk, string s3File)
        {
            try
            {
                S3ClientFarmFieldGUIDs clientFarmFieldGUIDs = new S3ClientFarmFieldGUIDs();
                // The client GUID comes from the dataset parameter. The farm and field GUIDs are
                // filled in below only when those records are found.
                clientFarmFieldGUIDs.ClientGUID = m_DatasetGUID;

                FRM farm = null;
                PFD tmppfd = null;
                WKR workerResp = null;
                DVC dvcUsed = null;
                CPC cpc = null;
                CTP crop = null;

                string txtFarmName = string.Empty;
                string txtFieldName = string.Empty;
                string txtWorkerName = string.Empty;
                string txtDeviceName = string.Empty;
                string txtCulturePractice = string.Empty;
                string txtCropType = string.Empty;

                // FileMode.Create overwrites an existing file. The naming methods already choose
                // names that do not exist yet, except for a race with other writers.
                using (BinaryWriter bw = new BinaryWriter(new FileStream(s3File, FileMode.Create)))
                {
                    //Get Farm
                    if (m_FarmList != null)
                    {
                        // Found by exact ID match. A task without FarmIdRef matches only a farm
                        // whose ID is also null.
                        farm = m_FarmList.Find((frm) => { return frm.FarmId == tsk.FarmIdRef; });
                        if (farm != null)
                        {
                            txtFarmName = farm.FarmDesignator;
                            clientFarmFieldGUIDs.FarmGUID = farm.FarmId;
                        }
                    }

                    //Get Worker
                    if (m_WorkerList != null)
                    {
                        workerResp = m_WorkerList.Find((wkr) => { return wkr.WorkerId == tsk.ResponsibleWorkerIdRef; });
                        if (workerResp != null) txtWorkerName = workerResp.WorkerDesignator;
                    }

                    //Get DeviceAllocation
                    if ((m_DeviceList != null) && (tsk.DeviceAllocation != null))
                    {
                        // Only the first device allocation is used.
                        dvcUsed = m_DeviceList.Find((dvc) => { return dvc.DeviceID == tsk.DeviceAllocation[0].DeviceIdRef; });
                        if (dvcUsed != null) txtDeviceName = dvcUsed.DeviceDesignator;
                    }

                    //Get CulturePractice
                    if ((m_CulturePracticeList != null) && (tsk.OperTechPractise != null))
                    {
                        cpc = m_CulturePracticeList.Find((cpcX) => { return cpcX.CulturePracticeID == tsk.OperTechPractise[0].CulturePracticeIdRef; });
                        if (cpc != null) txtCulturePractice = cpc.CulturePracticeDesignator;
                    }

                    //Get Partfield
                    if (m_PartfieldList != null)
                    {
                        // tmppfd stays null when nothing matches. The crop lookup, GUIDs, guidance
                        // lines and boundary then write nothing for it.
                        tmppfd = m_PartfieldList.Find((pfd) => { return pfd.PartfieldID == tsk.PartfieldIdRef; });
                        if (tmppfd != null)
                        {
                            if (m_WriteFieldNumber != 0)
                            {
                                txtFieldName = tmppfd.PartfieldCode + " " + tmppfd.PartfieldDesignator;
                            }
                            else
                            {
                                txtFieldName = tmppfd.PartfieldDesignator;
                            }
                            clientFarmFieldGUIDs.FieldGUID = tmppfd.PartfieldID;
                        }
                    }

                    //Get CropType
                    if ((m_CropTypeList != null) && (tmppfd != null))
                    {
                        crop = m_CropTypeList.Find((ctp) => { return ctp.CropTypeId == tmppfd.CropTypeIdRef; });
                        if (crop != null) txtCropType = crop.CropTypeDesignator;
                    }

                    #region write file statistics
                    // File signature: the characters 'A' and 'S', then the version as ASCII bytes,
                    // then a terminating zero byte.
                    bw.Write(new char[] { 'A', 'S' });
                    var itemBytes = System.Text.Encoding.ASCII.GetBytes(m_AirStarVersion);
                    bw.Write(itemBytes);
                    bw.Write((byte)0);

                    // The file is registered after the header, so the catch block can remove it
                    // from the protocol again if a later section fails.
                    m_ISOtoS3Protokoll.AddFile(s3File);  

                    System.Reflection.Assembly assembly = System.Reflection.Assembly.GetExecutingAssembly();
                    AssemblyInfo assemblyInfo = new AssemblyInfo(assembly);

                    string writerVersionString = assemblyInfo.Version;
                    // Used when the assembly info gives no version string.
                    if (string.IsNullOrEmpty(writerVersionString))
                    {
                        writerVersionString = "AS3.61";
                    }

                    S3OutbackFileStatistics outbackStatistics = new S3OutbackFileStatistics(writerVersionString);
                    outbackStatistics.Write(bw);
                    #endregion

                    #region write job info
                    // The same flag also chooses between S3Marker and S3UnicodeMarker when markers
                    // are created.
                    bool useLegacyMarker60 = (m_S3WriteFlags & S3WriteFlags.UseLegacyMarker60) != 0;

                    S3OutbackJobInfo outbackJobInfo = new S3OutbackJobInfo(useLegacyMarker60, txtFarmName, txtFieldName, txtWorkerName, txtDeviceName, txtCulturePractice, txtCropType);
                    outbackJobInfo.Write(bw);
                    #endregion

                    #region write job filter
                    S3JobFilter outbackJobFilter = new S3JobFilter(m_DatasetName);
                    outbackJobFilter.Write(bw);
                    #endregion

                    #region write guid
                    // Written only when at least one GUID has content. The record is therefore
                    // optional in the layout.
                    if (!clientFarmFieldGUIDs.IsEmpty())
                    {
                        //Write IDs of Root, Farm and Field           
                        clientFarmFieldGUIDs.Write(bw);
                    }
                    #endregion

                    #region write track pattern and sub area
                    S3OutbackSubArea outbackSubArea = new S3OutbackSubArea();
                    // The loop runs for i from 0 to 7, so the same empty sub-area record is
                    // written eight times.
                    for (int i = 0; i <= 7; i++)
                    {
                        outbackSubArea.Write(bw);
                    }
                    #endregion

                    #region SITE CUSTOMER NOTES
                    S3OutbackJobNotes outbackNotes = new S3OutbackJobNotes();
                    outbackNotes.Write(bw);
                    #endregion

                    // Stores the resolved master-data names for this file in the protocol.
                    m_ISOtoS3Protokoll.SetStammdaten(s3File, txtDeviceName, txtWorkerName, txtCulturePractice, txtFarmName, txtFieldName, txtCropType);

                    // Guidance lines are written before the boundary, and the boundary before the
                    // markers. Each returned count goes into the protocol under this file.
                    m_ISOtoS3Protokoll.SetGuidanceLineCount(s3File, 
                        WriteGuidanceLines(bw, tmppfd, m_ABContourDistMax_M));

                    m_ISOtoS3Protokoll.SetFieldBoundaryCount(s3File,
                        WriteFieldBoundary(bw, tmppfd, m_BoundaryDistMax_M));

                    m_ISOtoS3Protokoll.SetMarkerCount(s3File,
                        WriteMarker(bw, tsk.CommentAllocation));
                }
            }
            catch (Exception ex)
            {
                // The using block has already closed the writer when this runs, so the partial
                // file can be deleted.
                log.Error("In: ISOtoS3Converter/WriteTskToS3 :" + ex.ToString());
                // A template that could not be written completely is removed and not reported.
                if (File.Exists(s3File)) File.Delete(s3File);
                m_ISOtoS3Protokoll.RemoveFile(s3File);
            }
        }

        /// <summary>
        /// Writes one marker per comment allocation that has a stamp with a position. Only the
        /// first stamp and its first position are used. The count increases for every such
        /// allocation, even when no marker could be built.
        /// </summary>
        private int WriteMarker(BinaryWriter bw, CAN[] commentAllocations)
        {
            int cntNodesWritten = 0;  
            if (commentAllocations == null) return cntNodesWritten;

            S3Marker s3_marker = null;
            foreach (CAN xCAN in commentAllocations)
            {
                if ((xCAN.AllocationStamp != null)
                    && (xCAN.AllocationStamp[0].Position != null))
                {
                    // The marker type comes from the coded comment reference after its first three
                    // characters, which must parse as a number 0 to 255; an allocation without it
                    // or without a position makes no marker.
                    try
                    {
                        // Convert.ToByte throws when the text after the first three characters is
                        // not a number between 0 and 255, or when the reference is shorter than
                        // three characters. The catch then sets s3_marker to null.
                        CreateS3MarkerFromISOPosition(out s3_marker,
                            Convert.ToByte(xCAN.CodedCommandIdRef.Substring(3)), xCAN.AllocationStamp[0].Position[0], xCAN.FreeCommentText);
                    }
                    catch (Exception exc)
                    {
                        s3_marker = null;
                        log.Error("In: ISOtoS3Converter/WriteMarker :" + exc.ToString());
                    }
                    if (s3_marker != null)
                    {
                        // This bit decides between UTF-8 and the other text encoding inside the
                        // marker's write.
                        s3_marker.Write(bw, ((m_S3WriteFlags & S3WriteFlags.UnicodeIsUTF8) != 0));
                    }
                    cntNodesWritten ++;
                }
            }

            return cntNodesWritten;
        }
       
        /// <summary>
        /// Writes only the first polygon of type Partfield. Its exterior linestrings become
        /// closed-polygon markers and its interior linestrings become open-polygon markers. The
        /// count covers exterior linestrings only.
        /// </summary>
        private int WriteFieldBoundary(BinaryWriter bw, PFD tmppfd, double distanceMax_M)
        {
            int cntNodesWritten = 0;
            if ((tmppfd == null) || (tmppfd.Polygon == null)) return cntNodesWritten;

            S3Marker s3_marker = null;
            foreach (PLN xPln in tmppfd.Polygon)
            {
                //Search FieldBoundary
                if (xPln.PolygonType == PLNA.Partfield)
                {
                    #region write field boundaries
                    // A Partfield polygon without linestrings ends the method. Any later Partfield
                    // polygon is never looked at.
                    if (xPln.Linestring == null) return cntNodesWritten;
                    for (int i = 0; i < xPln.Linestring.Length; i++)
                    {
                        LSG linestring = xPln.Linestring[i];

                        //close polygon if it is not closed
                        if ((linestring.Point[0].PointEast != linestring.Point[linestring.Point.Length - 1].PointEast)
                            || (linestring.Point[0].PointNorth != linestring.Point[linestring.Point.Length - 1].PointNorth))
                        {
                            // Appends a copy of the first point when the ring is open, so the
                            // boundary always ends where it starts. Array.Resize works through the
                            // field reference, so the loaded XML model is changed too.
                            System.Array.Resize<PNT>(ref linestring.Point, linestring.Point.Length + 1);
                            linestring.Point[linestring.Point.Length - 1] = linestring.Point[0];
                        }

                        //ensure maximum distance between linestring points (normally smaller than 1.0 m)
                        if (distanceMax_M > 0)
                        {
                            // Interpolation may return a new linestring. The closing step above
                            // therefore has to run first, so the closing segment gets points as
                            // well.
                            linestring = ISOService.InterpolateLinestringPoints(linestring, distanceMax_M);
                        }

                        if (linestring.LinestringType == LSGA.PolygonExterior)
                        {
                            //field boundaries
                            if (linestring.Point != null)
                            {
                                bool nameIsSet = false;
                                foreach (PNT xPoint in linestring.Point)
                                {
                                    // Only the first point starts the polygon and carries the
                                    // name. If it has no designator, it takes the polygon
                                    // designator, and if that is missing, the linestring
                                    // designator.
                                    if (!nameIsSet)
                                    {
                                        if (string.IsNullOrEmpty(xPoint.PointDesignator))
                                        {
                                            if (!string.IsNullOrEmpty(xPln.PolygonDesignator))
                                            {
                                                xPoint.PointDesignator = xPln.PolygonDesignator;
                                            }
                                            else if (!string.IsNullOrEmpty(linestring.LinestringDesignator))
                                            {
                                                xPoint.PointDesignator = linestring.LinestringDesignator;
                                            }
                                        }

                                        CreateS3MarkerFromISOPoint(out s3_marker, (byte)MarkerTypeEnum.StartClosedPolygonS3, xPoint);
                                        nameIsSet = true;
                                    }
                                    else
                                    {
                                        CreateS3MarkerFromISOPoint(out s3_marker, (byte)MarkerTypeEnum.ModelPolygonPoint, xPoint);
                                    }

                                    s3_marker.Write(bw, ((m_S3WriteFlags & S3WriteFlags.UnicodeIsUTF8) != 0));
                                }
                                if (nameIsSet)
                                {
                                    cntNodesWritten ++;
                                }
                            }
                        }
                        else if (linestring.LinestringType == LSGA.PolygonInterior)
                        {
                            //obstacles
                            if (linestring.Point != null)
                            {
                                bool nodeTaged = false;
                                foreach (PNT xPoint in linestring.Point)
                                {
                                    if (!nodeTaged)
                                    {
                                        // Interior rings (obstacles) start with the open-polygon
                                        // marker type, even though they were closed above. They
                                        // get no name and are not counted.
                                        CreateS3MarkerFromISOPoint(out s3_marker, (byte)MarkerTypeEnum.StartOpenPolygonS3, xPoint);
                                        nodeTaged = true;
                                    }
                                    else
                                    {
                                        CreateS3MarkerFromISOPoint(out s3_marker, (byte)MarkerTypeEnum.ModelPolygonPoint, xPoint);
                                    }

                                    s3_marker.Write(bw, ((m_S3WriteFlags & S3WriteFlags.UnicodeIsUTF8) != 0));
                                }
                            }
                        }
                    }
                    #endregion
                    // Returns right after the first Partfield polygon, so further Partfield
                    // polygons are ignored.
                    return cntNodesWritten;
                }
            }

            return cntNodesWritten;
        }

        /// <summary>
        /// Turns guidance-path linestrings into S3 data. Exactly two points give an AB line as
        /// start and end markers. Three or more points give an AB contour of nodes sharing one
        /// contourId. The count is the number of lines and contours finished.
        /// </summary>
        private int WriteGuidanceLines(BinaryWriter bw, PFD tmpPfd, double distanceMax_M)
        {
            int cntNodesWritten = 0;
            if ((tmpPfd == null) || (tmpPfd.Linestring == null)) return cntNodesWritten;

            S3Marker s3_marker = null;
            byte contourId = 0;

            //Write Guidance Lines
            S3ABContourNode s3_node = null;
            for (int i = 0; i < tmpPfd.Linestring.Length; i++)
            {
                LSG linestring = tmpPfd.Linestring[i];

                //Guidance line
                if ((linestring.LinestringType == LSGA.GuidancePath)
                    && (linestring.Point != null)
                    && (linestring.Point.Count() >= 2))
                {

                    // The two-point check uses the original points, because interpolation is
                    // applied only on the contour branch.
                    if (linestring.Point.Count() == 2)
                    {
                        CreateS3MarkerFromISOPoint(out s3_marker, (byte)MarkerTypeEnum.StartPointS3, linestring.Point[0]);
                        if (s3_marker != null)
                        {
                            if (!string.IsNullOrEmpty(linestring.LinestringDesignator))
                            {
                                s3_marker.LabelString = linestring.LinestringDesignator;
                            }
                            s3_marker.Write(bw, ((m_S3WriteFlags & S3WriteFlags.UnicodeIsUTF8) != 0));

                            CreateS3MarkerFromISOPoint(out s3_marker, (byte)MarkerTypeEnum.EndPointS3, linestring.Point[1]);
                            if (s3_marker != null)
                            {
                                if (!string.IsNullOrEmpty(linestring.LinestringDesignator))
                                {
                                    s3_marker.LabelString = linestring.LinestringDesignator;
                                }
                                s3_marker.Write(bw, ((m_S3WriteFlags & S3WriteFlags.UnicodeIsUTF8) != 0));

                                // Counted only when both the start and the end marker were created
                                // and written.
                                cntNodesWritten++;
                            }
                        }
                    }
                    else //Write ABContour to S3
                    {
                        //ensure maximum distance between linestring points (normally smaller than 1.0 m)
                        if (distanceMax_M > 0)
                        {
                            // Interpolation happens before the point count is taken, so the node
                            // loop below runs over the interpolated points.
                            linestring = ISOService.InterpolateLinestringPoints(linestring, distanceMax_M);
                        }

                        // Point 0 is the A node. If it has no name, the linestring designator is
                        // used as its note.
                        CreateS3ContourNodeFromISOPoint(out s3_node, linestring.Point[0], contourId, NodeTypeEnum.A_StartingPointS3);
                        if (s3_node != null)
                        {
                            if (string.IsNullOrEmpty(s3_node.NoteString) && !string.IsNullOrEmpty(linestring.LinestringDesignator))
                            {
                                s3_node.NoteString = linestring.LinestringDesignator;
                            }

                            // The last argument turns the enlarge option on for this A node unless
                            // the DontEnlargeFirstABContour bit (0x08) is set. Every later node
                            // passes false.
                            s3_node.Write(bw,
                                ((m_S3WriteFlags & S3WriteFlags.UnicodeIsUTF8) != 0),
                                ((m_S3WriteFlags & S3WriteFlags.DontEnlargeFirstABContour) == 0));

                            // cntNode is the last index. With 4 points, index 0 is A, indexes 1
                            // and 2 are continuous nodes, and index 3 is B.
                            int cntNode = linestring.Point.Count() - 1;
                            for (int i2 = 1; i2 < cntNode; i2++)
                            {
                                CreateS3ContourNodeFromISOPoint(out s3_node, linestring.Point[i2], contourId, NodeTypeEnum.ContinousPointS3);
                                if (s3_node != null)
                                {
                                    //a enlarge only at the first ABContour
                                    s3_node.Write(bw,
                                        ((m_S3WriteFlags & S3WriteFlags.UnicodeIsUTF8) != 0),
                                        false);
                                }
                            }
                            CreateS3ContourNodeFromISOPoint(out s3_node, linestring.Point[cntNode], contourId, NodeTypeEnum.B_EndingPointS3);
                            if (s3_node != null)
                            {
                                //a enlarge only at the first ABContour
                                s3_node.Write(bw,
                                    ((m_S3WriteFlags & S3WriteFlags.UnicodeIsUTF8) != 0),
                                    false);

                                // The ID moves on only when the B node was created, so every
                                // contour that is counted gets its own contourId.
                                contourId += 1;
                                cntNodesWritten++;
                            }
                        }
                    }
                }
            }

            return cntNodesWritten;
        }

        /// <summary>
        /// Builds a marker from an ISO point, or sets marker to null and logs on a conversion
        /// error. The height goes through Convert.ToInt32 before the cast to float, so any fraction
        /// is rounded away.
        /// </summary>
        private void CreateS3MarkerFromISOPoint(out S3Marker marker, byte markerType, PNT xPoint)
        {
            try
            {
                if ((m_S3WriteFlags & S3WriteFlags.UseLegacyMarker60) != 0)
                {
                    marker = new S3Marker(
                        markerType,
                        Convert.ToDouble(xPoint.PointNorth),
                        Convert.ToDouble(xPoint.PointEast),
                        (float)Convert.ToInt32(xPoint.PointUp),
                        xPoint.PointDesignator);
                }
                else
                {
                    marker = new S3UnicodeMarker(
                        markerType,
                        Convert.ToDouble(xPoint.PointNorth),
                        Convert.ToDouble(xPoint.PointEast),
                        (float)Convert.ToInt32(xPoint.PointUp),
                        xPoint.PointDesignator);
                }
            }
            catch (Exception exc)
            {
                marker = null;
                log.Error("In: ISOtoS3Converter/CreateS3MarkerFromISOPoint :" + exc.ToString());
            }
        }

        /// <summary>
        /// Same as CreateS3MarkerFromISOPoint, but reads the PTN position fields and takes the
        /// label from the caller instead of the point designator.
        /// </summary>
        private void CreateS3MarkerFromISOPosition(out S3Marker marker, byte markerType, PTN xPosition, string labelString)
        {
            try
            {
                if ((m_S3WriteFlags & S3WriteFlags.UseLegacyMarker60) != 0)
                {
                    marker = new S3Marker(
                        markerType,
                        Convert.ToDouble(xPosition.PositionNorth),
                        Convert.ToDouble(xPosition.PositionEast),
                        (float)Convert.ToInt32(xPosition.PositionUP),
                        labelString);
                }
                else
                {
                    marker = new S3UnicodeMarker(
                        markerType,
                        Convert.ToDouble(xPosition.PositionNorth),
                        Convert.ToDouble(xPosition.PositionEast),
                        (float)Convert.ToInt32(xPosition.PositionUP),
                        labelString);
                }
            }
            catch (Exception exc)
            {
                marker = null;
                log.Error("In: ISOtoS3Converter/CreateS3MarkerFromISOPosition :" + exc.ToString());
            }
        }

        /// <summary>
        /// Builds one AB contour node. Unlike markers, the height goes through Convert.ToSingle and
        /// keeps its fraction. On a conversion error node is null, and callers skip writing it.
        /// </summary>
        private void CreateS3ContourNodeFromISOPoint(out S3ABContourNode node, PNT xPoint, byte contourId, NodeTypeEnum nodeType)
        {
            try
            {
                string name = xPoint.PointDesignator;

                node = new S3ABContourNode(
                    contourId,
                    Convert.ToByte(nodeType),
                    Convert.ToDouble(xPoint.PointNorth),
                    Convert.ToDouble(xPoint.PointEast),
                    Convert.ToSingle(xPoint.PointUp),
                    name);
            }
            catch (Exception exc)
            {
                node = null;
                log.Error("In: ISOtoS3Converter/CreateS3ContourNodeFromISOPoint :" + exc.ToString());
            }
        }

        /// <summary>
        /// Builds a compressed position stamped with the current local time. PointUp is divided by
        /// 1000 before it is passed on.
        /// </summary>
        void CreateS3PositionCompressedFromISOPoint(out S3PositionCompressed position, PNT xPoint)
        {
            try
            {
                position = new S3PositionCompressed(
                    DateTime.Now,
                    Convert.ToDouble(xPoint.PointNorth),
                    Convert.ToDouble(xPoint.PointEast),
                    Convert.ToDouble(xPoint.PointUp) / 1000,
                    0, 64);
            }
            catch (Exception exc)
            {
                position = null;
                log.Error("In: ISOtoS3Converter/CreateS3PositionCompressedFromISOPoint :" + exc.ToString());
            }
        }

        /// <summary>
        /// Shared logger. Every catch block in this class reports through it with the method name
        /// as prefix.
        /// </summary>
        private static ILog log = AcLogManager.GetLogger(typeof(ISOtoS3Converter));

        /// <summary>
        /// Bits from the WriteFlags parameter, tested with bitwise AND, so several can be combined
        /// in one integer.
        /// </summary>
        enum S3WriteFlags
        {
            UseLegacyMarker60 = 0x0001,
            UnicodeIsUTF8 = 0x0002,
            UnicodeIsUTF16 = 0x0004,
            DontEnlargeFirstABContour = 0x0008,
            AutoCreateTemplates = 0x0010,
        }


        /// <summary>
        /// Removes accents by decomposing to FormD and dropping the combining marks, so "é" becomes
        /// "e". Letters that do not decompose, such as "ß", stay unchanged.
        /// </summary>
        private string removeDiacritics(string s)
        {
            //http://stackoverflow.com/questions/249087/convert-unicode-to-ascii-without-errors-in-c-sharp

            string stFormD = s.Normalize(NormalizationForm.FormD);
            StringBuilder sb = new StringBuilder();

            for (int ich = 0; ich < stFormD.Length; ich++)
            {
                char c = stFormD[ich];
                // Only nonspacing marks are removed. Base letters and all other categories are
                // kept in their decomposed order.
                if (CharUnicodeInfo.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark)
                {
                    sb.Append(c);
                }
            }

            return (sb.ToString());
        }
        #endregion

    }
}
