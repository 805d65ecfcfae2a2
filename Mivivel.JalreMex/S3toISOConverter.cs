/*
 * Converts a set of S3 files into one ISO 11783 task set: a TASKDATA.XML in the destination
 * directory plus, per file, a binary time log and its XML header. DoConvert reads every listed
 * source file, then walks the files that were read, building one task per file. Farm, device,
 * worker, culture practice, crop type and coded comment entries are collected in instance lists,
 * and files that carry the same designator share one entry. Only after all files are processed
 * does WriteListsToISO copy these lists into the XML object, which is then serialised. The read
 * flags can suppress boundaries, guidance lines, tasks and time logs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using static Mivivel.Iso.Xml.BasicComponents;
using Mivivel.Iso2;
using Mivivel.General.VB6Interface;
using Mivivel.Iso;
using Mivivel.Iso.BinFile;
using System.IO;
using Mivivel.General;
using Microsoft.VisualBasic;
using log4net;

namespace Mivivel.JalreMex
{
    /// <summary>
    /// One instance holds the state of a single conversion run. The lists and the file counter are
    /// instance fields that are filled while DoConvert runs and are cleared nowhere in this class.
    /// </summary>
    public class S3toISOConverter
    {
        /// <summary>
        /// Bit flags taken from the numeric "ReadFlags" input parameter. They can be combined: for
        /// example 12 (8 + 4) skips both partfield boundaries and guidance patterns, while tasks
        /// and time logs are still written.
        /// </summary>
        enum S3ReadFlags
        {
            IgnoreTemIntroIfDatasetMatches = 1,  // don't read TEM data if was inserted into this dataset
            NoGuidancePatterns = 4,              // Do not read Guides from S3File
            NoPartfieldBoundaries = 8,           // Do not read PartfieldBoundaries from S3File
            NoTasksOrTlgs = 16,                  // Do not generate Tasks or Tlgs
        }

        private static ILog log = AcLogManager.GetLogger(typeof(S3toISOConverter));
        /// <summary>
        /// ID prefixes. Each is joined with m_FileCount of the file that first creates the object,
        /// so the third file read yields "TSK3", and a new farm first seen in that file becomes
        /// "FRM3".
        /// </summary>
        private const string DEVICEID = @"DVC";
        private const string DEVICEELEMEMTID = @"DET";
        private const string TASKID = @"TSK";
        private const string FARMID = @"FRM";
        private const string WORKERID = @"WKR";
        private const string CULTUREPRACTICEID = @"CPC";
        private const string CROPID = @"CTP";

        /// <summary>
        /// Holds only the files that were read without an exception. Missing or unreadable files go
        /// to the protocol as error files and are not added here.
        /// </summary>
        List<S3FileHandler> m_S3Files = new List<S3FileHandler>();
        IsoBusXml m_isoBusXML = new IsoBusXml();
        /// <summary>
        /// Callback handle from the "PrgCb" parameter. Zero means no progress reporting, and
        /// m_progressBar then stays null.
        /// </summary>
        uint m_CallbackPrg;
        Progress m_progressBar;
        /// <summary>
        /// 1-based number of the file being converted in the second loop of DoConvert. It is the
        /// suffix of every generated ID and of the TLG file names, so it counts read files, not
        /// positions in the source list.
        /// </summary>
        int m_FileCount = 0;
        string m_DestinationDirectory;
        List<string> m_SourceFiles;
        /// <summary>
        /// Passed on to every S3FileHandler.ReadFromS3File together with the
        /// IgnoreTemIntroIfDatasetMatches bit.
        /// </summary>
        string m_DatasetGUID;
        S3ReadFlags m_ReadFlags;

        // Lists for creation
        List<string> m_LoggingDDIs;
        /// <summary>
        /// These lists start as null and are created by the first Create method that needs them.
        /// WriteListsToISO only fills the XML sections whose list exists.
        /// </summary>
        List<DVC> m_Devices;
        List<WKR> m_Worker;
        List<CPC> m_CulturePractice;
        List<FRM> m_Farms;
        List<TSK> m_Tasks;
        List<PFD> m_Partfields;
        List<CTP> m_CropType;
        List<CCT> m_CodedComments;

        /// <summary>
        /// Collects per-file results such as error files, counts and the bin file name, which
        /// DoConvert returns through paramsOut in its finally block.
        /// </summary>
        S3toISOConverterProtokoll m_S3toIsoProtokoll = new S3toISOConverterProtokoll();
        S3CodedCommentFactory m_CodedCommentFactory = new S3CodedCommentFactory();

        #region Public & Internal

        /// <summary>
        /// Returns true only if the TASKDATA.XML was serialised. paramsIn uses "key:value" entries:
        /// DestDir, SrcFile (paths joined by '|'), PrgCb, DatasetGUID and ReadFlags. A missing
        /// SrcFile throws ArgumentException to the caller. Any other failure is logged and yields
        /// false. In every case, ErrorFiles and FileProtokoll are written back to paramsOut.
        /// </summary>
        public bool DoConvert(string[] paramsIn, string[] paramsOut)
        {
            var inParameters = new Parameters(ref paramsIn, ":");
            var outParameters = new Parameters(ref paramsOut, ":");
            bool bResult;

            try
            {
                string sourceFiles = string.Empty;
                inParameters.ParseValue("DestDir", ref m_DestinationDirectory);
                inParameters.ParseValue("SrcFile", ref sourceFiles);
                inParameters.ParseValue("PrgCb", ref m_CallbackPrg);

                inParameters.ParseValue("DatasetGUID", ref m_DatasetGUID);
                uint readFlags = 0;
                // The flags are parsed as uint and cast, so bits with no enum member are kept but
                // no code here tests them.
                inParameters.ParseValue("ReadFlags", ref readFlags);
                m_ReadFlags = (S3ReadFlags)readFlags;



                // An absent or empty SrcFile is the only case that leaves this method by
                // exception; the catch below rethrows it.
                if (sourceFiles == null || sourceFiles == string.Empty)
                {
                    throw new ArgumentException("There are no Source Files in paramsIn!");
                }

                // For example, "a.s3|b.s3" gives two paths. An empty segment, as from a trailing
                // '|', fails File.Exists and is recorded as an error file.
                m_SourceFiles = sourceFiles.Split('|').ToList();

                foreach (var file in m_SourceFiles)
                {
                    try
                    {
                        // A missing file is recorded and skipped without being logged.
                        if (!File.Exists(file))
                        {
                            m_S3toIsoProtokoll.AddErrorFile(file);
                            continue;
                        }

                        S3FileHandler s3File = new S3FileHandler();
                        // Reading happens entirely before any conversion. This way the speed check
                        // and the progress step below can look at all readable files at once.
                        s3File.ReadFromS3File(file, m_DatasetGUID, (m_ReadFlags & S3ReadFlags.IgnoreTemIntroIfDatasetMatches) != 0);
                        m_S3Files.Add(s3File);

                        m_S3toIsoProtokoll.AddFile(file); // Protokoll - File is
                    }
                    catch (FormatException ex)
                    {
                        log.Error("Die Datei: " + file + "ist nicht im JalreMex-Format " + ex.ToString());
                        m_S3toIsoProtokoll.AddErrorFile(file); // Protokoll - File is in Error
                    }
                    catch (Exception ex)
                    {
                        log.Error("Die Datei: " + file + "konnte aus unbekannten Gründen nicht gelesen werden " + ex.ToString());
                        m_S3toIsoProtokoll.AddErrorFile(file); // Protokoll - File is in Error
                    }

                }
                // The directory string is used as the full output path, TASKDATA.XML inside
                // DestDir. toXMLFile at the end writes to it.
                m_isoBusXML.Directory = m_DestinationDirectory + "\\TASKDATA.XML";
                IsoLib2.WriteIsoHeader(ref m_isoBusXML);
                m_isoBusXML.SchemaLocation = @"ISO11783_Taskfile_20130405.xsd";


                // Musterstellung erst mal mit allem

                bool bWithSpeed = m_S3Files.Exists(f => f.HasSpeed);

                // A single DDI list serves all files. If any one file has speed data, every time
                // log gets the speed DDI in its header, and speed samples are only written for the
                // records that carry them.
                CreateLoggingDDIs(bWithSpeed);
                
                double progressPerFile = 0;
                double i = 0;

                // Progress is reported only with a callback and at least one read file. This also
                // keeps the division below away from zero.
                if (m_CallbackPrg != 0 && m_S3Files.Count() > 0)
                {
                    m_progressBar = new Progress();
                    m_progressBar.prgSetProgressFunction(m_CallbackPrg);
                    // For example, 4 files give 25 per file, and the bar reports 25, 50, 75 and
                    // 100 at the start of each file.
                    progressPerFile = 100d / m_S3Files.Count();
                    m_progressBar.prgSetProgress(0, 0);
                }
                
                foreach (var file in m_S3Files)
                {
                    // Incremented before any object is created, so the first file gets suffix 1
                    // and the TLG name TLG00001.
                    m_FileCount++;

                    // Update the progress bar
                    if (m_progressBar != null)
                    {
                        i = i + progressPerFile;
                        m_progressBar.prgSetProgress((int)Math.Round(i), 0);
                    }

                    S3OutbackFileStatistics fileStatistics = file.Records.GetFileStatistics();
                    S3OutbackJobInfo jobInfo = file.Records.GetJobInfo();
                    TSK tmpTsk = new TSK();
                    DVC tmpdvc = new DVC();
                    PFD tmppfd = new PFD();


                    // Each file gets its own task, even when farm, device or worker entries are
                    // shared with earlier files.
                    tmpTsk.TaskID = TASKID + m_FileCount;

                    // Without job info, the task keeps no farm, device, worker, practice,
                    // partfield or comment references. tmpdvc then stays the empty DVC created
                    // above.
                    if (jobInfo != null)
                    {
                        CreateFarm(jobInfo, ref tmpTsk);
                        // Also sets the task's single device allocation. The returned device
                        // supplies the element ID for the DLV objects and the time log header.
                        tmpdvc = CreateDeviceBody(fileStatistics, jobInfo, ref tmpTsk);
                        CreateWorker(jobInfo, ref tmpTsk);
                        CreateCulturePractice(jobInfo, ref tmpTsk);


                        var fieldService = new S3PartfieldService();
                        // The partfield service adds the new or found partfield to m_Partfields
                        // through the ref argument. Boundaries, guidance lines and crop type below
                        // are attached to the returned partfield.
                        tmppfd = fieldService.CreatePartfield(jobInfo, ref tmpTsk, m_FileCount, ref m_Partfields);
                        if ((m_ReadFlags & S3ReadFlags.NoPartfieldBoundaries) == 0)
                        {
                            List<LSG> LSGList = null;
                            // The boundary markers are first converted into a list of LSG objects,
                            // and the next call writes these into the partfield. The returned
                            // count goes into the protocol.
                            fieldService.GetISOFieldBoundary(file.FieldBoundaryMarker, 0, ref LSGList);
                            int cntFieldBount = fieldService.WriteFieldBoundaryToISO(tmppfd, LSGList, jobInfo);
                            m_S3toIsoProtokoll.SetFieldBoundaryCount(file.FileName, cntFieldBount);
                        }
                        // Only AB lines are counted in the protocol. Contour lines are written as
                        // well but are not counted.
                        if ((m_ReadFlags & S3ReadFlags.NoGuidancePatterns) == 0)
                        {
                            int cntRefLines = fieldService.WriteABLinesToISO(tmppfd, file.ReferenceLineMarker, jobInfo);
                            m_S3toIsoProtokoll.SetGuidanceLineCount(file.FileName, cntRefLines);
                            fieldService.WriteABContoursToISO(tmppfd, file.ContourLineRecords, jobInfo);
                        }

                        // Must follow CreatePartfield, because the crop type reference is set on
                        // tmppfd, not on the task.
                        CreateCropType(jobInfo, tmppfd);

                        // The returned count covers only markers that were converted without an
                        // exception, so the protocol can report markers and comments separately.
                        int cntComments = CreateCommentAllocations(ref tmpTsk, file.OtherMarker);
                        m_S3toIsoProtokoll.AddMarkerInfo(file.FileName, file.OtherMarker.Count, cntComments);
                        m_S3toIsoProtokoll.SetRecordCount(file.FileName, file.RemainingRecords);
                        m_S3toIsoProtokoll.SetVersion(file.FileName, file.Version);

                    }

                    // Every generated task is marked finished, whatever the file contains.
                    tmpTsk.TaskStatus = TSKG.Finished;
                    
                    // Must run before CreateDLVObjects: it allocates tmpTsk.Time with one element,
                    // and the next line passes that element by ref.
                    CreateTimeElement(file.Positions, fileStatistics, ref tmpTsk);

                    // Area totals from the file statistics go onto the task's single time element
                    // as DLVs.
                    CreateDLVObjects(ref tmpTsk.Time[0], fileStatistics, tmpdvc);                                
                    
                    // A time log needs at least one position. Without positions, or with
                    // NoTasksOrTlgs set, no TLG reference, header XML or bin file is produced for
                    // this file.
                    if ((m_ReadFlags & S3ReadFlags.NoTasksOrTlgs) == 0 && file.Positions != null && file.Positions.Count > 0)
                    {
                        CreateTlg(tmpTsk);
                        // CreateTlg, WriteTlgXmlFile and WriteBinFile all derive their names from
                        // m_FileCount. The TLG element "TLG00003" therefore matches the files
                        // TLG00003.xml and TLG00003.bin.
                        WriteTlgXmlFile(m_DestinationDirectory, tmpdvc);
                        string binFileName;
                        long countOfBinFileErrors;
                        WriteBinFile(m_DestinationDirectory, file.Positions, out binFileName, out countOfBinFileErrors);

                        m_S3toIsoProtokoll.AddBinFileInfo(file.FileName, binFileName, file.Positions.Count, countOfBinFileErrors);
                    }

                    // The task list is created even when no task is added. With NoTasksOrTlgs set,
                    // the XML therefore gets an empty task section instead of none.
                    if (m_Tasks == null)
                    {
                        m_Tasks = new List<TSK>();
                    }
                    // The task is still fully built under NoTasksOrTlgs so its protocol entries
                    // exist, but it is left out of the output.
                    if ((m_ReadFlags & S3ReadFlags.NoTasksOrTlgs) == 0)
                    {
                        m_Tasks.Add(tmpTsk);
                    }
                }

                // Schreibt die erzeugten Listen in die IsoXML
                WriteListsToISO();

                try
                {
                    // A write failure is logged and returns false. It is not passed to the outer
                    // catch.
                    Mivivel.Iso.Xml.XMLBasics.toXMLFile(m_isoBusXML.Directory, m_isoBusXML.GetType(), m_isoBusXML);
                    bResult=true;
                }
                catch (Exception ex)
                {
                    log.Error("In: S3toISOConverter/DoConvert ist das Schreiben nach XML fehlgeschlagen: " + ex.ToString());
                    bResult = false;
                }

            }
            catch (ArgumentException argException)
            {
                // Rethrown so the caller sees the missing-source error. The finally block still
                // writes the output parameters first.
                throw argException;
            }
            catch (Exception ex)
            {
                log.Error("In: S3toISOConverter/DoConvert :" + ex.ToString());
                bResult = false;
            }
            finally
            {
                // These run even after an exception, so the caller always gets the error file list
                // and the protocol of whatever was processed.
                outParameters.SetValue("ErrorFiles", m_S3toIsoProtokoll.GetErrorFiles());
                outParameters.SetValue("FileProtokoll", m_S3toIsoProtokoll.GetFileProtokoll());
                outParameters.CopyToArray(ref paramsOut, ":");

                // Resets the caller's progress display to zero after the run.
                if (m_progressBar != null)
                {
                    m_progressBar.prgSetProgress(0, 0);
                }
            }
            return bResult;
        }
        #endregion

        #region create Variable from fileStructure
        /// <summary>
        /// Function to create FRM
        /// </summary>
        /// <param name="jobInfo"></param>
        /// <param name="tmpTsk"></param>
        private void CreateFarm(S3OutbackJobInfo jobInfo, ref TSK tmpTsk)
        {
            // Looks up or adds the farm named by jobInfo.FarmID and points the task at it. An
            // empty FarmID leaves the task without a farm. A null FarmID reaches Trim and ends in
            // the catch, where it is only logged.
            FRM tmpFarm;

            try
            {
                if (jobInfo.FarmID == string.Empty)
                {
                    return;
                }

                if (m_Farms == null)
                {
                    m_Farms = new List<FRM>();
                }

                // exists?
                tmpFarm = m_Farms.Find(frm => frm.FarmDesignator == IsoLib.TrimToIsoStringLength(jobInfo.FarmID.Trim(), frm.FarmDesignatorLength));

                // The lookup compares the trimmed designator, already cut to the ISO length. Two
                // farm IDs that differ only beyond that length therefore share one FRM, and the ID
                // stays the one from the first file, such as FRM1.
                if (tmpFarm == null)
                {
                    tmpFarm = new FRM();
                    tmpFarm.FarmId = FARMID + m_FileCount;
                    tmpFarm.FarmDesignator = IsoLib.TrimToIsoStringLength(jobInfo.FarmID.Trim(), tmpFarm.FarmDesignatorLength);
                    m_Farms.Add(tmpFarm);
                }
                tmpTsk.FarmIdRef = tmpFarm.FarmId;
            }
            catch (Exception ex)
            {
                log.Error("In: S3toISOConverter/CreateFarm :" + ex.ToString());
            }
        }

        /// <summary>
        /// Function to create DVC
        /// </summary>
        /// <param name="fileStats"></param>
        /// <param name="jobInfo"></param>
        /// <param name="tmpTsk"></param>
        /// <returns></returns>
        private DVC CreateDeviceBody(S3OutbackFileStatistics fileStats, S3OutbackJobInfo jobInfo, ref TSK tmpTsk)
        {
            // Returns the device for this file, either found by designator or newly added. If an
            // exception is caught, it returns whatever was found or created before the failure,
            // possibly null.
            DVC tmpDvc = null;

            try
            {
                string machineDesignator = jobInfo.MachineID.Trim();

                // A blank machine ID gets a built name. For example, width 24 and version "3.1"
                // give "Device 24.0m v3.1", and width 12.345 gives "Device 12.35m". Only this
                // built name is cut to the DVC designator length; a given MachineID is used as
                // trimmed.
                if (string.IsNullOrEmpty(machineDesignator))
                {
                    machineDesignator = "Device";

                    if (fileStats.MachineWidth > 0)
                    {
                        machineDesignator += string.Format(" {0:0.0#}m", fileStats.MachineWidth);
                    }
                    if (!string.IsNullOrEmpty(fileStats.ApplicationVersion))
                    {
                        machineDesignator += @" v" + fileStats.ApplicationVersion;
                    }

                    DVC dummyDVC = new DVC();
                    machineDesignator = IsoLib.TrimToIsoStringLength(machineDesignator, dummyDVC.DeviceDesignatorLength);
                }

                if (m_Devices == null)
                {
                    m_Devices = new List<DVC>();
                }

                //suchen ob schon vorhanden
                tmpDvc = m_Devices.Find(dvc => dvc.DeviceDesignator == machineDesignator);

                // A new device gets fixed labels and exactly one device element with object ID 1.
                // CreateDLVObjects and WriteTlgXmlFile both refer to DeviceElement[0].
                if (tmpDvc == null)
                {
                    tmpDvc = new DVC();
                    tmpDvc.DeviceID = DEVICEID + m_FileCount;
                    tmpDvc.DeviceDesignator = machineDesignator;
                    // Fallback that uses the generated ID, for example "Device DVC2". The built
                    // name above is never empty, so this only applies if the trimming returned an
                    // empty string.
                    if (string.IsNullOrEmpty(tmpDvc.DeviceDesignator))
                    {
                        tmpDvc.DeviceDesignator = string.Format("Device {0}", tmpDvc.DeviceID);
                    }
                    tmpDvc.DeviceSoftwareVersion = "1.0";
                    tmpDvc.DeviceStructureLabel = "00000000000000";
                    tmpDvc.DeviceLocalizationLabel = "FF000000000000";
                    tmpDvc.WorkingSetMasterName = "0000000000000000";

                    DET tmpDET = new DET();
                    {
                        tmpDET.DeviceElementID = DEVICEELEMEMTID + m_FileCount;
                        tmpDET.DeviceElementObjectId = 1;
                        tmpDET.DeviceElementType = DETC.Device;
                        tmpDET.DeviceElementDesignator = @"All elements";
                        tmpDET.DeviceElementNumber = 0;
                        tmpDET.ParentObjectID = 0;
                    }

                    tmpDvc.DeviceElement = new DET[1];
                    tmpDvc.DeviceElement[0] = tmpDET;

                    m_Devices.Add(tmpDvc);
                }

                // Replaces any existing allocation, so a task always has at most this one device
                // allocation.
                tmpTsk.DeviceAllocation = new DAN[1];
                tmpTsk.DeviceAllocation[0] = CreateDanObject(tmpDvc);
                return tmpDvc;
            }
            catch (Exception ex)
            {
                log.Error("In S3toISOConverter/CreateDeviceBody: " + ex.ToString());
                return tmpDvc;
            }
        }

        /// <summary>
        ///  Function to create CTP
        /// </summary>
        /// <param name="jobInfo"></param>
        /// <param name="tmppfd"></param>
        private void CreateCropType(S3OutbackJobInfo jobInfo, PFD tmppfd)
        {
            // Attaches a crop type to the partfield, not the task. An empty Crop leaves the
            // partfield without one. Entries are shared across files by their length-limited,
            // trimmed designator, like farms.
            CTP tmpCtp;

            try
            {
                if (jobInfo.Crop == string.Empty)
                {
                    return;
                }

                if (m_CropType == null)
                {
                    m_CropType = new List<CTP>();
                }

                // Exists
                tmpCtp = m_CropType.Find(ctp => ctp.CropTypeDesignator == IsoLib.TrimToIsoStringLength(jobInfo.Crop.Trim(), ctp.CropTypeDesignatorLength));

                if (tmpCtp == null)
                {
                    tmpCtp = new CTP();
                    tmpCtp.CropTypeId = CROPID + m_FileCount;
                    tmpCtp.CropTypeDesignator = IsoLib.TrimToIsoStringLength(jobInfo.Crop.Trim(), tmpCtp.CropTypeDesignatorLength);

                    m_CropType.Add(tmpCtp);
                }
                tmppfd.CropTypeIdRef = tmpCtp.CropTypeId;
            }
            catch(Exception ex)
            {
                log.Error("In: S3toISOConverter/CreateCropType :" + ex.ToString());
            }
        }

        private void CreateWorker(S3OutbackJobInfo jobInfo, ref TSK tmpTsk)
        {
            // Same lookup-or-add scheme as CreateFarm, keyed on the trimmed and length-limited
            // OperatorID. The worker is referenced twice on the task: as the responsible worker
            // and as its only worker allocation.
            WKR tmpWkr;
            WAN tmpWan;

            try
            {
                if (jobInfo.OperatorID == string.Empty)
                {
                    return;
                }

                if (m_Worker == null)
                {
                    m_Worker = new List<WKR>();
                }

                // exists?
                tmpWkr = m_Worker.Find(wkr => wkr.WorkerDesignator == IsoLib.TrimToIsoStringLength(jobInfo.OperatorID.Trim(), wkr.WorkerDesignatorLength));

                if (tmpWkr == null)
                {
                    tmpWkr = new WKR();
                    tmpWkr.WorkerId = WORKERID + m_FileCount;
                    tmpWkr.WorkerDesignator = IsoLib.TrimToIsoStringLength(jobInfo.OperatorID.Trim(), tmpWkr.WorkerDesignatorLength);

                    m_Worker.Add(tmpWkr);
                }
                tmpTsk.ResponsibleWorkerIdRef = tmpWkr.WorkerId;

                // The worker allocation array is replaced, not extended, so each task holds
                // exactly one entry.
                tmpWan = new WAN();
                tmpWan.WorkerIdRef = tmpWkr.WorkerId;
                tmpTsk.WorkerAllocation = new WAN[1];
                tmpTsk.WorkerAllocation[0] = tmpWan;
            }
            catch (Exception ex)
            {
                log.Error("In: S3toISOConverter/CreateWorker :" + ex.ToString());
            }
        }

        /// <summary>
        /// Function to create CPC
        /// </summary>
        /// <param name="jobInfo"></param>
        /// <returns></returns>
        private void CreateCulturePractice(S3OutbackJobInfo jobInfo, ref TSK tmpTsk)
        {
            // Same lookup-or-add scheme keyed on jobInfo.Operation. The task receives a single OTP
            // that references the culture practice; an empty Operation leaves OperTechPractise
            // unset.
            CPC tmpCpc;
            OTP tmpOtp;

            try
            {
                if (jobInfo.Operation == string.Empty)
                {
                    return;
                }

                if (m_CulturePractice == null)
                {
                    m_CulturePractice = new List<CPC>();
                }

                //suchen ob schon vorhanden
                tmpCpc = m_CulturePractice.Find(cpc => cpc.CulturePracticeDesignator == IsoLib.TrimToIsoStringLength(jobInfo.Operation.Trim(), cpc.CulturePracticeDesignatorLength));

                if (tmpCpc == null)
                {
                    tmpCpc = new CPC();
                    tmpCpc.CulturePracticeID = CULTUREPRACTICEID + m_FileCount;
                    tmpCpc.CulturePracticeDesignator = IsoLib.TrimToIsoStringLength(jobInfo.Operation.Trim(), tmpCpc.CulturePracticeDesignatorLength);

                    m_CulturePractice.Add(tmpCpc);
                }

                tmpOtp = new OTP();
                tmpOtp.CulturePracticeIdRef = tmpCpc.CulturePracticeID;
                tmpTsk.OperTechPractise = new OTP[1];
                tmpTsk.OperTechPractise[0] = tmpOtp;
            }
            catch(Exception ex)
            {
                log.Error("In S3toISOConverter/CreateCulturePractice: " + ex.ToString());
            }
        }

        private int CreateCommentAllocations(ref TSK tmpTsk, S3MarkerList marker)
        {
            // The array is sized for every marker. A marker that throws is not counted, so the
            // next marker reuses its slot, and the last slots can stay null or hold a partly built
            // entry.
            tmpTsk.CommentAllocation = new CAN[marker.Count];
            int i = 0;
            CCT commentRef;
            foreach (S3Marker m in marker)
            {
                try
                {
                    tmpTsk.CommentAllocation[i] = new CAN();
                    // A null result, when the factory knows no comment for this marker type, still
                    // yields an allocation with free text and position but without a coded comment
                    // reference.
                    commentRef = CreateOrGetCodedComment(m.MarkerType);
                    if (commentRef != null)
                    {
                        tmpTsk.CommentAllocation[i].CodedCommandIdRef = commentRef.CodedCommentId;
                    }
                    // The marker label is cut to the allowed free-text length of the CAN.
                    tmpTsk.CommentAllocation[i].FreeCommentText = Mivivel.Iso.IsoLib.TrimToIsoStringLength(m.LabelString, tmpTsk.CommentAllocation[i].FreeCommentTextLength);

                    tmpTsk.CommentAllocation[i].AllocationStamp = new ASP[1];
                    tmpTsk.CommentAllocation[i].AllocationStamp[0] = new ASP();
                    tmpTsk.CommentAllocation[i].AllocationStamp[0].Position = new PTN[1];

                    tmpTsk.CommentAllocation[i].AllocationStamp[0].Position[0] = new PTN();
                    tmpTsk.CommentAllocation[i].AllocationStamp[0].Position[0].PositionNorth = Convert.ToDecimal(m.Latitude);
                    tmpTsk.CommentAllocation[i].AllocationStamp[0].Position[0].PositionEast = Convert.ToDecimal(m.Longitude);
                    // Altitude is scaled by 1000 and converted to an integer. Latitude and
                    // longitude above are kept as decimal degrees without scaling.
                    tmpTsk.CommentAllocation[i].AllocationStamp[0].Position[0].PositionUP = Convert.ToInt32(m.Altitude * 1000);
                    tmpTsk.CommentAllocation[i].AllocationStamp[0].Position[0].PositionStatus = PTND.PositionStatusNotAvailable;
                    // Each marker becomes one allocation stamp holding exactly one position.
                    tmpTsk.CommentAllocation[i].AllocationStamp[0].Type = 4; //Point

                    i++;
                }
                catch (Exception ex)
                {
                    log.Error("In: S3toISOConverter/CreateCommentAllocations :" + ex.ToString());
                }
            }
            return i;
        }

        /// <summary>
        /// Searches for existing CCTs, if theris none a new CCT is created and added to the Outputlist.
        /// </summary>
        /// <param name="markerType"></param>
        /// <returns></returns>
        private CCT CreateOrGetCodedComment(byte markerType)
        {
            // Caches coded comments by ID. The cache key is "CCT" plus the marker type, for
            // example "CCT7" for type 7, so the factory's comments must carry that ID for later
            // markers to find them. Null results are not cached, so the factory is asked again for
            // the next marker of that type.
            CCT result = null;

            try
            { 
                if (m_CodedComments == null)
                {
                    m_CodedComments = new List<CCT>();
                }

                CCT tmpCct = m_CodedComments.Find(cct => cct.CodedCommentId == "CCT"+markerType.ToString());

                if (tmpCct == null)
                {
                    tmpCct = m_CodedCommentFactory.CreateCodedComment(markerType);
                    if (tmpCct != null)
                    {
                        m_CodedComments.Add(tmpCct);
                    }
                }

                return tmpCct;
            }
            catch (Exception ex)
            {
                log.Error("In: S3toISOConverter/CreateOrGetCodedComment :" + ex.ToString());
                return result;
            }
        }

        private void CreateTimeElement(S3PositionList posList, S3OutbackFileStatistics fileStats, ref TSK tmpTsk)
        {

            // Stays zero unless there are at least two positions. When it is zero, no Duration is
            // written.
            ulong workingTime = 0;

            try
            {
                tmpTsk.Time = new TIM[1];
                tmpTsk.Time[0] = new TIM();

                // With two or more positions, start and stop come from the first and last
                // position. The list is therefore expected to be in time order.
                if (posList != null && posList.Count > 1)
                {

                    tmpTsk.Time[0].Start = IsoLib.IsoDateTimeEncode(posList[0].TimeOfPosition);
                    tmpTsk.Time[0].TimeStop = IsoLib.IsoDateTimeEncode(posList[posList.Count - 1].TimeOfPosition);

                    workingTime = CalculateWorkingTime(posList);
                }
                else
                {
                    // Ohne Positionen werden die statischen Werte aus der S3-Datei genommen, "CreationTime" und "Last Update":
                    DateTime dateTimeStart = fileStats.TimeOfCreation;
                    DateTime dateTimeEnd = fileStats.TimeOfLastUpdate;

                    // A creation time within 24 hours of the fixed reference date is treated as
                    // unset and replaced by the current time. An end time in that window becomes
                    // start plus 5 minutes.
                    if (Math.Abs((dateTimeStart - new DateTime(1990, 1, 1)).TotalHours) <= 24)
                        dateTimeStart = DateTime.Now;

                    if (Math.Abs((dateTimeEnd - new DateTime(1990, 1, 1)).TotalHours) <= 24)
                        dateTimeEnd = dateTimeStart.Add(new TimeSpan(0, 5, 0));

                    tmpTsk.Time[0].Start = IsoLib.IsoDateTimeEncode(dateTimeStart);
                    tmpTsk.Time[0].TimeStop = IsoLib.IsoDateTimeEncode(dateTimeEnd);
                }


                // Setting time element as Started & Stop defined
                tmpTsk.Time[0].Type = 0x4;

                // Duration holds whole seconds as a decimal string, for example "9000".
                if (workingTime > 0)
                {
                    tmpTsk.Time[0].Duration = Convert.ToString(workingTime);
                }

            }
            catch(Exception ex)
            {
                log.Error("In: S3toISOConverter/CreateTimeElement :" + ex.ToString());
            }
        }

        /// <summary>
        /// Sums working seconds per calendar day and ignores the time between days. Positions are
        /// assumed to be in time order, because each group's first and last element are taken as
        /// its start and end.
        /// </summary>
        private ulong CalculateWorkingTime(S3PositionList posList)
        {

            // Empty file
            if (posList == null || posList.Count <= 0)
            {
                return 0;
            }

            // only one day
            DateTime startTime = posList[0].TimeOfPosition;

            // Single day: last minus first, with fractional seconds dropped by the cast. For
            // example, 08:00:00 to 10:00:30.7 gives 7230.
            if (startTime.Date == posList[posList.Count - 1].TimeOfPosition.Date)
            {
                DateTime stopTime = posList[posList.Count - 1].TimeOfPosition;
                TimeSpan tmpTimespan = stopTime.Subtract(posList[0].TimeOfPosition);
                return (ulong)tmpTimespan.TotalSeconds;
            }

            //more days
            var grouped = posList.GroupBy(pos => pos.TimeOfPosition.Date, pos => pos);
            ulong totalSeconds = 0;
            foreach (var item in grouped)
            {
                totalSeconds += (ulong)(item.ElementAt(item.Count() - 1).TimeOfPosition - item.ElementAt(0).TimeOfPosition).TotalSeconds;
            }

            return totalSeconds;
        }

        /// <summary>
        /// Function to writes tlg XML-file
        /// </summary>
        /// <param name="destinationDirectory"></param>
        /// <param name="tmpdvc"></param>
        private void WriteTlgXmlFile(string destinationDirectory, DVC tmpdvc)
        {

            // Writes the time log header for the current file. It declares one DLV per logging
            // DDI, in m_LoggingDDIs order, all bound to the device's first element. WriteBinFile
            // uses the same list index as the order number of each value.
            try
            {
                List<DLV_TimeLog> dlv_list = new List<DLV_TimeLog>();

                foreach (string ddiString in m_LoggingDDIs)
                {
                    DLV_TimeLog tmpdlv = new DLV_TimeLog();
                    tmpdlv.DataLogDDI = ddiString;
                    tmpdlv.DeviceElementIdRef = tmpdvc.DeviceElement[0].DeviceElementID;
                    dlv_list.Add(tmpdlv);
                }
                {
                    ISO_XmlTimeLog tmpisoxml = new ISO_XmlTimeLog();

                    tmpisoxml.DataLogValue = dlv_list.ToArray();
                    tmpisoxml.Position = new PTN_TimeLog();
                    // Every position attribute and Start are set to empty strings rather than
                    // values. The binary records written in WriteBinFile carry the actual time and
                    // position data.
                    tmpisoxml.Position.PositionNorth = string.Empty;
                    tmpisoxml.Position.PositionEast = string.Empty;
                    tmpisoxml.Position.PositionUP = string.Empty;
                    tmpisoxml.Position.PositionStatus = string.Empty;
                    tmpisoxml.Position.PDOP = string.Empty;
                    tmpisoxml.Position.HDOP = string.Empty;
                    tmpisoxml.Position.NumberOfSatellites = string.Empty;
                    tmpisoxml.Position.GpsUtcTime = string.Empty;
                    tmpisoxml.Position.GpsUtcDate = string.Empty;
                    tmpisoxml.Start = string.Empty;

                    {
                        TlgXMLWriter writer = new TlgXMLWriter(Path.Combine(destinationDirectory, GenerateFileName(m_FileCount, ".xml")), tmpisoxml);
                        writer.Write();
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure is only logged, so DoConvert still writes the bin file for this file.
                log.Error("In S3toISOConverter/WriteTlgXmlFiles: " + Path.Combine(destinationDirectory, GenerateFileName(m_FileCount, ".xml")) + ex.ToString());
            }
        }

        /// <summary>
        /// Writes one binary record per position to TLGnnnnn.bin. binFile holds the path, and
        /// sampleErrorCounter counts records the writer refused. Exceptions are logged with the
        /// counts reached so far, and the writer is always closed in finally.
        /// </summary>
        private void WriteBinFile(string destinationDirectory, S3PositionList posList, out string binFile, out long sampleErrorCounter)
        {
            TlgBinWriter tlgBinWriter = null;
            sampleErrorCounter = 0;
            binFile = string.Empty;

            try
            {
                binFile = destinationDirectory + @"\" + GenerateFileName(m_FileCount, ".bin");
                tlgBinWriter = new TlgBinWriter(binFile);


                TLGBinReader.TLG_Struct TLGStruct = new TLGBinReader.TLG_Struct();
                // The array is sized for every logging DDI (2 or 3) and reused for all samples.
                // nNumDlv tells the writer how many entries of this sample are valid.
                TLGBinReader.PDV_Struct[] PdvStruct = new TLGBinReader.PDV_Struct[m_LoggingDDIs.Count];

                // FindIndex yields the position of each DDI in the header list: 0 and 1, and 2
                // only when speed is logged, otherwise -1. These positions are written as the
                // order numbers of the values.
                int iCumulDist = m_LoggingDDIs.FindIndex(s => s == "E2F5");
                int iCumulTime = m_LoggingDDIs.FindIndex(s => s == "E2F6");
                int iRelSpeed  = m_LoggingDDIs.FindIndex(s => s == "E006");

                foreach (var pos in posList)
                {
                    // k restarts for each sample. The spray status and area flags are always
                    // written, so every record holds at least two values.
                    int k = 0;
                    // Spray on
                    PdvStruct[k].bDlvOrderNumber = Convert.ToByte(iCumulDist);
                    PdvStruct[k++].nProcessDataValue = Convert.ToInt32(pos.ExtractPositionFlagSprayStatus());

                    // Area flags ( NoAreaFlag, OutsideOfField, SkipArea, Overlap )
                    PdvStruct[k].bDlvOrderNumber = Convert.ToByte(iCumulTime);
                    PdvStruct[k++].nProcessDataValue = Convert.ToInt32(pos.ExtractPositionFlagArea());

                    // A speed value is added only for S3Position records and only when the speed
                    // DDI is in the list. This makes records within one file differ in their value
                    // count, 2 or 3.
                    if (pos.RecordType == S3Position.RECORD_TYPE && iRelSpeed >= 0)
                    {
                        var s3Pos = pos as S3Position;

                        if (s3Pos != null)
                        {
                            PdvStruct[k].bDlvOrderNumber = Convert.ToByte(iRelSpeed);
                            PdvStruct[k++].nProcessDataValue = Convert.ToInt32(s3Pos.SpeedE006);
                        }
                    }

                    TLGStruct.nNumDlv = k;
                    TLGStruct.apdvProcessDataValue = PdvStruct;
                    // The date is the number of days since the DateSerial reference day.
                    // Convert.ToUInt16 throws for a time before that day, and the catch below then
                    // ends the whole file.
                    TLGStruct.snDate = Convert.ToUInt16(DateAndTime.DateDiff(DateInterval.Day, DateAndTime.DateSerial(1980, 1, 1), pos.TimeOfPosition, FirstDayOfWeek.System, FirstWeekOfYear.System));
                    TLGStruct.nTimeOfDay = Convert.ToUInt32(GetMillisecondsSinceMidnight(pos.TimeOfPosition));
                    TLGStruct.bNumberOfSatellites = 0;
                    // Scaled to 1e-7 degrees. For example, latitude 48.1234567 becomes 481234567.
                    TLGStruct.nPositionNorth = Convert.ToInt32(pos.Latitude * 10000000);
                    TLGStruct.nPositionEast = Convert.ToInt32(pos.Longitude * 10000000);
                    TLGStruct.bPositionStatus = Convert.ToByte(2); // 2 = hochwertige Differentialposition
                    TLGStruct.nPositionUp = Convert.ToInt32(pos.Altitude * 1000);

                    // A refused record is counted but does not stop the loop. The count goes to
                    // the protocol through the out parameter.
                    if (!tlgBinWriter.Write(TLGStruct))
                    {
                        sampleErrorCounter++;
                    }
                }

                if (log.IsInfoEnabled)
                    log.Info("Im File: " + destinationDirectory + @"\" + GenerateFileName(m_FileCount, ".bin") + " wurden " + posList.Count + " Datensätze geschrieben. Fehler hierbei : " + sampleErrorCounter);
            }
            catch (Exception ex)
            {
                log.Error("In S3toISOConverter/WriteBinFile: " + destinationDirectory + @"\" + GenerateFileName(m_FileCount, ".bin") + " " + ex.ToString());
            }
            finally
            {
                if (tlgBinWriter != null)
                {
                    tlgBinWriter.Done();
                }
            }
        }

        private void CreateTlg(TSK tsk)
        {
            try
            {
                // The time log name has no extension. It equals the base name of the .xml and .bin
                // files written for the same m_FileCount, for example "TLG00002".
                TLG tmpTlg = new TLG();
                // Generate Tlg-element     
                tmpTlg.Filename = GenerateFileName(m_FileCount, string.Empty);
                tmpTlg.TimeLogType = new TLT[1];
                tmpTlg.TimeLogType[0] = TLT.BinaryType;
                // Replaces the task's time log array, so each task references exactly one binary
                // time log.
                tsk.TimeLog = new TLG[1];
                tsk.TimeLog[0] = tmpTlg;
            }
            catch (Exception ex)
            {
                log.Error("S3toISOConverter/CreateTlg: " + ex.ToString());
            }
        }

        #endregion

        #region create further object

        private DAN CreateDanObject(DVC dvc)
        {
            // Builds the device allocation from the device's ID and working set master name. A
            // null device throws inside the try, and the method then returns null.
            try
            {
                
                DAN tmpDan = new DAN();
                tmpDan.DeviceIdRef = dvc.DeviceID;
                tmpDan.WorkingSetMasterNameValue = dvc.WorkingSetMasterName;
                return tmpDan;
            }
            catch(Exception ex)
            {
                log.Error("In S3toISOConverter/CreateDanObject: " + ex.ToString());
                return null;
            }
        }

        #endregion

        #region Help functions

        private void WriteListsToISO()
        {
            // fill the isoBusXML with the object-lists
            if (m_Devices != null)
            {
                m_isoBusXML.Device = m_Devices.ToArray();
            }
            if (m_Partfields != null)
            {
                m_isoBusXML.Partfield = m_Partfields.ToArray();
            }
            if (m_Tasks != null)
            {
                m_isoBusXML.Task = m_Tasks.ToArray();
            }
            if (m_Worker != null)
            {
                m_isoBusXML.Worker = m_Worker.ToArray();
            }
            if (m_CulturePractice != null)
            {
                m_isoBusXML.CulturePractice = m_CulturePractice.ToArray();
            }
            if (m_Farms != null)
            {
                m_isoBusXML.Farm = m_Farms.ToArray();
            }
            if (m_CropType != null)
            {
                m_isoBusXML.CropType = m_CropType.ToArray();
            }
            if (m_CodedComments != null)
            {
                m_isoBusXML.CodedComment = m_CodedComments.ToArray();
            }
        }

        private void CreateLoggingDDIs(bool bWithSpeed)
        {
            // Must run once before any time log is written: WriteTlgXmlFile and WriteBinFile both
            // depend on this order. The first two DDIs always take positions 0 and 1, and the
            // speed DDI takes position 2 when present.
            if (m_LoggingDDIs == null)
            {
                m_LoggingDDIs = new List<string>();
            }

            m_LoggingDDIs.Add("E2F5");
            m_LoggingDDIs.Add("E2F6");

            if (bWithSpeed)
            {
                m_LoggingDDIs.Add("E006");
            }
        }

        private void CreateDLVObjects(ref TIM time,S3OutbackFileStatistics fs, DVC dvc)
        {
            try
            {
                //Read all available data from fileStructure
                Dictionary<string, double> dix = new Dictionary<string, double>();
                dix.Add("0074", ConvertHaToQm(fs.MachineArea)); // Eff Area covered
                dix.Add("E2F7", ConvertHaToQm(fs.OverlapArea)); // Overlap Area
                dix.Add("E2F8", ConvertHaToQm(fs.SkipArea));    // Skip area
                dix.Add("E2F9", ConvertHaToQm(fs.PerimeterArea));// Perimeter Area

                List<DLV> dlv_list = new List<DLV>();

                // for all available data create DLV and DLV to timeElement
                foreach (var kv in dix)
                {
                    DLV tmpdlv = new DLV();
                    tmpdlv.DataLogDDI = kv.Key;

                    double val = kv.Value;
                    // Clamped to the int range. For example, 300000 ha gives 3,000,000,000 square
                    // metres, which becomes 2147483647.
                    if (val > int.MaxValue)
                    {
                        val = int.MaxValue;
                    }
                    else if (val < int.MinValue)
                    {
                        val = int.MinValue;
                    }

                    tmpdlv.DataLogValue = val;
                    // Needs a device with at least one element. If the device has none, the
                    // exception is caught and the time element keeps no DLVs.
                    tmpdlv.DeviceElementIdRef = dvc.DeviceElement[0].DeviceElementID;
                    dlv_list.Add(tmpdlv);
                }

                // Always true with four fixed entries.
                if (dlv_list.Count > 0)
                {
                    time.DataLogValue = dlv_list.ToArray();
                }
            }
            catch (Exception ex)
            {
                log.Error("In S3toISOConverter/CreateDLVObject: " + ex.ToString());
            }
        }

        private long ConvertHaToQm(double value)
        {
            // Multiplies by 10000 and rounds to the nearest whole number via Convert.ToInt64.
            return Convert.ToInt64(value * 10000);
        }

        private int GetMillisecondsSinceMidnight(DateTime date)
        {
            try
            {
                int milliseconds = 0;
                // This first adds up whole seconds, multiplies by 1000 and adds the sub-second
                // part. Example: 13:05:07.450 gives 47107450.
                milliseconds = date.Hour * 3600;
                milliseconds += date.Minute * 60;
                milliseconds += date.Second;
                // The largest result, 23:59:59.999, is 86399999, which fits in an int.
                return milliseconds * 1000 + date.Millisecond;
            }
            catch (Exception ex)
            {
                log.Error("In S3toISOConverter/GetMillisecondsSinceMidnight: " + ex.ToString());
                return 0;
            }
        }

        private String GenerateFileName(long fileId, string fileExtension)
        {
            try
            {
                // Pads the number to five digits. For example, (3, ".bin") gives "TLG00003.bin",
                // and a number above 99999 simply gets more digits.
                return "TLG" + string.Format("{0:00000}", fileId) + fileExtension;
            }
            catch(Exception ex)
            {
                log.Error("In S3toISOConverter/GenerateFileName: " + ex.ToString());
                return string.Empty;
            }
        }

        #endregion
    }
}
