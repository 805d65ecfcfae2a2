/*
 * Converts one or more AirStar source files into an ISOXML dataset through the external
 * S3toISOConverter, which writes into a fresh temp directory. One success flag gates the steps in
 * order: probe the target file name, run the converter, check that TASKDATA.XML exists, then move
 * the results next to the target file. A failed step skips the rest and leaves a localized reason
 * in retMessage, while exceptions are logged and rethrown. Existing ISOXML dataset files in the
 * target directory are deleted before the new ones are moved in. The finally block removes the
 * temp directory.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using log4net;
using Mivivel.General;
using Mivivel.General.VB6Interface;
using Mivivel.JalreMex;
using AirStar_ISOXML_Konverter.Properties;
using System.Windows.Forms;

namespace AirStar_ISOXML_Konverter
{
    class ConvertAirStar2ISOXML
    {
        // This object is used to have a static logger from within the actual method(s).
        private static readonly ILog log = AcLogManager.GetLogger(typeof(Main));

        /// <summary>
        /// Returns true only when a non-empty TASKDATA.XML was produced and moved to
        /// finalTargetFile. An unusable target name or an empty result returns false with the
        /// reason in retMessage. The directory of finalTargetFile receives every output file and is
        /// also the one cleared of old dataset files.
        /// </summary>
        public bool doConvert(List<string> sourceFiles, string finalTargetFile, bool boundaries, bool guidancePatterns, bool logData, out string retMessage)
        {
            retMessage = string.Empty;

            // Declared outside the try so the finally block can still remove the temp directory
            // after an exception.
            string targetDir = string.Empty;
            try
            {
                bool isConversionSuccessful = true;

                // Check target file eligability
                string targetFileTitle = string.Empty;
                if (isConversionSuccessful)
                {
                    targetDir = Extensions.CreateTempDirectory();

                    // Valid title?
                    targetFileTitle = Path.GetFileName(finalTargetFile);
                    try
                    {
                        // Creating and deleting an empty file of the same name inside the temp
                        // directory tests only whether the name is valid, without touching the
                        // real target location.
                        string fullPath = Path.Combine(targetDir, targetFileTitle);
                        using (File.Create(fullPath))
                        {
                        }
                        File.Delete(fullPath);
                    }
                    catch (Exception)
                    {
                        isConversionSuccessful = false;
                        retMessage = string.Format(l10n.GetString("UnableToCreateTargetFile_1"), finalTargetFile);
                    }
                }
                if (isConversionSuccessful)
                {
                    Parameters rs3Source = new Parameters();
                    Parameters rs3Target = new Parameters();
                    S3toISOConverter conv = new S3toISOConverter();

                    rs3Source.SetValue("LogFile", Extensions.GetLogFilePath());
                    // The converter receives all sources as one pipe-separated string; for
                    // example, paths A and B become "A|B".
                    string srcfiles = string.Join("|", sourceFiles);
                    rs3Source.SetValue("SrcFile", srcfiles);
                    rs3Source.SetValue("DestDir", targetDir);
                    // Bit field
                    // bit 3 	do not read boundaries
                    // bit 4 	do not write log data
                    int readFlags = (0);
                    // do not read gp pattern
                    if (!guidancePatterns)
                    {
                        // Each disabled option sets one bit: guidance patterns 4, boundaries 8,
                        // log data 16. For example, enabling only boundaries gives 4|16 = 20, and
                        // enabling all three leaves 0.
                        readFlags |= (1 << 2);
                    }
                    // do not read boundaries
                    if (!boundaries)
                    {
                        readFlags |= (1 << 3);
                    }
                    // do not read log data
                    if (!logData)
                    {
                        readFlags |= (1 << 4);
                    }
                    // Parameter values are passed as strings, so the flags go in as decimal text.
                    rs3Source.SetValue("ReadFlags", readFlags.ToString());

                    String[] sourceArrayFields = new string[10];
                    // The named values are packed with ':' as separator into string arrays of 10
                    // and 15 entries before DoConvert gets them; the target set stays empty in
                    // this direction.
                    rs3Source.CopyToArray(ref sourceArrayFields, ":");

                    String[] targetArrayFields = new string[15];
                    rs3Target.CopyToArray(ref targetArrayFields, ":");

                    conv.DoConvert(sourceArrayFields, targetArrayFields);

                    // Check if tasks file is near target file
                    FileInfo taskInfo = Extensions.SaveFileInfo(Path.Combine(targetDir, "TASKDATA.XML"));
                    // The converter's outcome is judged only by TASKDATA.XML in the temp
                    // directory; a missing or zero-length file counts as no result.
                    if (taskInfo == null || !taskInfo.Exists || taskInfo.Length <= 0)
                    {
                        isConversionSuccessful = false;
                        retMessage = l10n.GetString("ConversionWithoutOutcome");
                    }
                }
                if (isConversionSuccessful)
                {
                    // Copy and rename to target file name
                    if (!targetFileTitle.Equals("TASKDATA.XML", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // Renaming inside the temp directory first lets the later move use
                        // targetFileTitle for both the default and a custom name. The
                        // case-insensitive test keeps the file from being moved onto itself.
                        File.Move(Path.Combine(targetDir, "TASKDATA.XML"), Path.Combine(targetDir, targetFileTitle));
                    }
                    string targetDirectory = Path.GetDirectoryName(finalTargetFile);

                    // Delete all isoxml associated files in target directory
                    foreach (var file in Extensions.GetIsoDatasetFiles(targetDirectory))
                    {
                        // Old TA*, LINKLIST and numbered ISOXML files are removed before anything
                        // new arrives, so the target directory does not mix two datasets.
                        File.Delete(file);
                    }

                    int totalFiles = 0;
                    long bytesSum = 0;
                    // Copy TASKDATA.XML to target file name
                    bytesSum += Extensions.FileMoveEx(Path.Combine(targetDir, targetFileTitle), finalTargetFile, true/*overwriteExisting*/);
                    // totalFiles and bytesSum cover the task file plus each accepted TLG file, and
                    // both feed the success message.
                    totalFiles++;
                    // Export all files

                    DirectoryInfo sourceFolder = new DirectoryInfo(targetDir);
                    // The test looks for the extension as a substring of ".XML|.BIN", so .xml and
                    // .bin pass in any case while, for example, .TXT does not.
                    foreach (FileInfo fileInfo in sourceFolder.GetFiles("TLG*.*"))
                    {
                        // Only TLG*.XML and TLG*.BIN will be accepted as User specific registered DDI files.
                        // All other TLG*#.*(# any character) won't be taken over.
                        if (".XML|.BIN".IndexOf(fileInfo.Extension, StringComparison.InvariantCultureIgnoreCase) >= 0)
                        {
                            // Each log file keeps its name and replaces any file of that name in
                            // the target directory.
                            bytesSum += Extensions.FileMoveEx(fileInfo.FullName, Path.Combine(targetDirectory, fileInfo.Name), true/*overwriteExisting*/);
                            totalFiles++;
                        }
                    }

                    // For example, the task file plus two TLG files of 1536 bytes in total give 3
                    // files and "1.5 KB".
                    retMessage = string.Format(l10n.GetString("SuccessfulConversion_3"), totalFiles, Extensions.FormatBytes(bytesSum), targetDirectory);
                }

                return isConversionSuccessful;
            }
            catch (Exception ex)
            {
                ConvertAirStar2ISOXML.log.Error("doConvert threw an exception.", ex);
                throw ex;
            }
            finally
            {
                // Delete isoxml temp directory
                if (!string.IsNullOrEmpty(targetDir))
                {
                    string tempDir = Path.GetTempPath();
                    // Recursive deletion runs only when the path contains the system temp path,
                    // which a directory from CreateTempDirectory does.
                    if (targetDir.IndexOf(tempDir) >= 0)
                    {
                        Directory.Delete(targetDir, true);
                    }
                }
            }
        }
    }
}
