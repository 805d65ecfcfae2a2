using System;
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
    /// <summary>
    /// Converts an ISO 11783 task file to vendor guidance files. It checks the inputs, asks before
    /// writing to unexpected removable folders, converts in a temp folder and copies the results to
    /// the target.
    /// </summary>
    class ConvertISOXML2AirStar
    {
        // This object is used to have a static logger from within the actual method(s).
        private static readonly ILog log = AcLogManager.GetLogger(typeof(Main));

        // Application name
        string appTitle;

        // Constructor
        public ConvertISOXML2AirStar(string appTitleA)
        {
            appTitle = appTitleA;
        } // constructor

        /// <summary>
        /// Returns false for handled failures. retMessage may stay empty when the user declined in
        /// a dialog or a message box was already shown. Exceptions are logged and rethrown, and the
        /// temp folder is always cleaned up.
        /// </summary>
        public bool doConvert(string sourceFile, string targetDirectory, string targetFormat, bool boundaries, bool guidancePatterns, bool logData, out string retMessage)
        {
            // Assume success for retMessage
            retMessage = "";

            // Assume success for this method
            bool isConversionSuccessful = true;

            // Prepare cleanup of temp directory
            string tempDirectory = null;

            try {
                // Initialize
                string sourceFileFullName = null; // Source is the ISOXML file
                String[] outputFiles = null; // Target is the AirStar file(s)
                var settings = Settings.Default;

                if (isConversionSuccessful)
                {
                    // (1) Check user input for source file validity

                    // Get file info
                    var sourceFileInfo = Extensions.SaveFileInfo(sourceFile);
                    // A missing, unreadable or zero-length source file stops the conversion before
                    // any folder is touched.
                    if ((sourceFileInfo == null) || (!sourceFileInfo.Exists) || (sourceFileInfo.Length == 0)) {
                        retMessage = string.Format(l10n.GetString("SourceFileDoesntExistOrEmpty_1"), sourceFile) +
                            "\r\n\r\n" + l10n.GetString("PleaseSelectIsoxmlSource");
                        isConversionSuccessful = false;
                    } else {
                        sourceFileFullName = sourceFileInfo.FullName;
                    } // fi valid
                } // fi success?

                // (2) Check user input for target directory validity
                if (isConversionSuccessful && !System.IO.Directory.Exists(targetDirectory))
                {
                    // Target folder available?
                    retMessage = string.Format(l10n.GetString("TargetFolderDoesntExistOrInaccessible_1"), targetDirectory);
                    isConversionSuccessful = false;
                }

                // (3) Removable drive check
                if (isConversionSuccessful && !targetDirectory.StartsWith(@"\\"))
                {
                    // Only the drive type of the target's root is checked. Fixed and network
                    // drives, and network shares, are written without asking.
                    DriveInfo driveInfo = new DriveInfo(Path.GetPathRoot(targetDirectory));
                    if (driveInfo.DriveType == DriveType.Removable)
                    {
                        // ISOXML source traditionally resides in GPS-PILOT directory.
                        // If user selected at least one of the allowed target directories everything is fine.
                        // Otherwise she/he must ask if this action is really intended
                        string[] allowedDirectories = settings.AllowedTargetRootDirectories.Split('|');

                        // Is the target directory the available one (GP#)?
                        string directoryOnly = removeDrive(targetDirectory);
                        // Allowed folders come from a '|'-separated setting and are compared
                        // case-insensitively against the path without its drive. For example,
                        // "E:\GP1" becomes "GP1", so the entries must be written in that form.
                        if (!allowedDirectories.Any(d => d.Equals(directoryOnly, StringComparison.OrdinalIgnoreCase)))
                        {
                            // Only Yes continues. No and Cancel both abort, and retMessage stays
                            // empty.
                            if (DialogResult.Yes != MessageBox.Show(string.Format(
                                  l10n.GetString("DoYouReallyWantToWriteTemTo_1") +
                                  "\r\n\r\n" + l10n.GetString("GpsPilotImportCapabilities") +
                                  "\r\n\r\n" + l10n.GetString("ContinueAndWriteTemTo_1"),
                                  targetDirectory),
                                appTitle,
                                MessageBoxButtons.YesNoCancel,
                                MessageBoxIcon.Question))
                            {
                                isConversionSuccessful = false;
                            }
                        } // if target is GP#
                    } // DriveType.Removable
                } // fi success?

                // Do the conversion
                if (isConversionSuccessful)
                {
                    // Create input parameters
                    Parameters rs3Source = new Parameters();
                    Parameters rs3Target = new Parameters();
                    ISOtoS3Converter conv = new ISOtoS3Converter();

                    // Source file, here the ISOXML
                    rs3Source.SetValue("Taskdata", sourceFileFullName);

                    // A temp folder serves as destination
                    tempDirectory = Extensions.CreateTempDirectory();
                    // The converter writes into a fresh temp folder so that its output can be
                    // listed and counted on its own.
                    rs3Source.SetValue("DestDir", tempDirectory);

                    int ccWriteFieldNr = settings.CCWriteFieldNumbers;
                    rs3Source.SetValue("CCWriteFieldNumber", ccWriteFieldNr.ToString());
                    rs3Source.SetValue("DatasetName", "FIELDSOFT GPS-PILOT Konverter");
                    
                    // Bit field
                    // bit0 write an extra binary file containing a 12 Byte header
                    // bit1 convert to LaserNav data
                    // bit2 for future use
                    // bit3 convert to S3 data
                    // bit4 convert field boundaries
                    // default bit0 + bit3 + bit4 = 25
                    int writeFlags = (0);         
                    // bit 4 convert boundaries always on!
                    writeFlags |= (1 << 4);
                    // The comparison is ordinal and case-sensitive. "{S3}" gives 1 + 8 + 16 = 25;
                    // any other format gives 2 + 16 = 18. Boundaries (bit 4) are always set,
                    // whatever the boundaries argument is.
                    if (targetFormat.Equals("{S3}"))
                    {
                        // Write binary container for JalreMex
                        writeFlags |= (1 << 0);
                        writeFlags |= (1 << 3); // convert gp pattern
                    }
                    else
                    {
                        writeFlags |= (1 << 1);
                    }
                    rs3Source.SetValue("WriteFlags", writeFlags.ToString());

                    float AbDistance = settings.ABContourDistMax_M;
                    // Distances are passed as text with two decimals, formatted in the current
                    // culture.
                    rs3Source.SetValue("ABContourDistMax_M", AbDistance.ToString("F2"));

                    float fieldBoundaryDistance = settings.BoundaryDistMax_M;
                    rs3Source.SetValue("BoundaryDistMax_M", fieldBoundaryDistance.ToString("F2"));

                    int settingNamingAlgo = settings.NamingAlgo;
                    rs3Source.SetValue("NamingAlgo", settingNamingAlgo.ToString());

                    var settingAirStarVersion = settings.AirStarVersion;
                    rs3Source.SetValue("AirStarVersion", settingAirStarVersion);

                    // Fill source array
                    String[] sourceArrayFields = new string[10];
                    // Fixed-size arrays of 10 source and 15 target fields; the parameters set
                    // above must fit into them.
                    rs3Source.CopyToArray(ref sourceArrayFields, ":");

                    // Fill target array, not applicapable here
                    String[] targetArrayFields = new string[15];
                    rs3Target.CopyToArray(ref targetArrayFields, ":");

                    // Do conversion
                    conv.DoConvert(sourceArrayFields, targetArrayFields);

                    // Get files from temp conversion folder
                    outputFiles = Directory.GetFiles(tempDirectory, "*.*");

                    // At least one output file required
                    if (outputFiles.Count() <= 0)
                    {
                        // This failure is reported by its own message box, so retMessage stays
                        // empty.
                        MessageBox.Show(l10n.GetString("ConversionDidFail") +
                            "\r\n\r\n" + l10n.GetString("EnsureIsoxmlSourceWithTasks"),
                            appTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        isConversionSuccessful = false;
                    } // fi outputFiles
                } // fi success?

                // Copy temp files to target directory
                if (isConversionSuccessful)
                {
                    // Clean up AirStar files first
                    clearAirStarFiles(targetDirectory);

                    // Copy file to
                    var airStarFolder = new string[] { targetDirectory };

                    // Copy all output files to all target directories and return how many files were copied to each directory
                    int copiedFilesNumber = copyFiles(outputFiles, airStarFolder);

                    // Check return value for errors
                    if (copiedFilesNumber < 0)
                    {
                        // The folder list is inserted into the message one path per line.
                        retMessage = string.Format(l10n.GetString("FailedToCopyTemFilesToFolder_1") +
                               "\r\n\r\n" + l10n.GetString("SelectTargetFolderWithFullAccess"), string.Join("\r\n", airStarFolder));
                        isConversionSuccessful = false;
                    }
                    else
                    {
                        // The count is the number of files copied into the last target folder.
                        retMessage = string.Format(l10n.GetString("SucessfulConversion_2"), copiedFilesNumber, string.Join("\r\n", airStarFolder));
                    }
                }

                return isConversionSuccessful;
            }
            catch (Exception ex)
            {
                log.Error("doConvert threw an exception.", ex);
                throw ex;
            }
            finally
            {
                // Delete isoxml temp directory
                if (tempDirectory != null && tempDirectory.Length > 0)
                {
                    string tempFile = Path.GetTempPath();
                    if (tempDirectory.IndexOf(tempFile) >= 0)
                    {
                        Directory.Delete(tempDirectory, true);
                    }
                } // Cleanup
            } // try
        } // public bool doConvert

        /// <summary>
        /// Deletes every .tem and .log file in the folder, including ones this tool did not
        /// produce, so stale files cannot mix with the new set.
        /// </summary>
        private void clearAirStarFiles(string targetDirectory)
        {
            // Remove files with extensions
            Directory.GetFiles(targetDirectory, "*." + "tem").ToList().ForEach(File.Delete);
            Directory.GetFiles(targetDirectory, "*." + "log").ToList().ForEach(File.Delete);
        }

        private bool isRootDirectory(string directory)
        {
            // True only when the path equals its own root. For example, "C:\" is true and "C:\GP1"
            // is false.
            return Path.GetPathRoot(directory).Equals(directory, StringComparison.OrdinalIgnoreCase);
        } // isRootDirectory()

        /// <summary>
        /// Strips the root, for example "E:\GP1\" becomes "GP1\". A path that does not start with
        /// its root is returned unchanged.
        /// </summary>
        private string removeDrive(string directory)
        {
            var rootPath = Path.GetPathRoot(directory);
            if (!string.IsNullOrEmpty(rootPath) && directory.StartsWith(rootPath, StringComparison.OrdinalIgnoreCase))
            {
                return directory.Substring(rootPath.Length);
            }
            return directory;
        } // removeDrive()

        /// <summary>
        /// When a prefix is given, it is put in front of the already combined path, not between its
        /// parts.
        /// </summary>
        private string[] createDirectoriesArray(string baseDirectory, string[] subdirectories, string prefix = null)
        {
            string[] directories = new string[subdirectories.Count()];

            // Assemble multiple targets based on one source
            for (int i = 0; i < subdirectories.Count(); i++)
            {
                if (prefix == null)
                {
                    directories[i] = Path.Combine(baseDirectory, subdirectories[i]);
                }
                else
                {
                    directories[i] = prefix + Path.Combine(baseDirectory, subdirectories[i]);
                }
            }

            return directories;
        } // createDirectoriesArray()

        /// <summary>
        /// Creates each target folder if needed. Existing names are never overwritten; a numbered
        /// name is used instead. The counter restarts for each folder, so the result is the count
        /// for the last folder only.
        /// </summary>
        private int copyFiles(string[] files2Copy, string[] targetDirectories)
        {
            int numberOfCopiedFilesPerTargetDirectory = 0;
            foreach (string target in targetDirectories)
            {
                // Create target directory
                if (!Directory.Exists(target))
                {
                    Directory.CreateDirectory(target);
                }

                // Copy all files into target directory
                numberOfCopiedFilesPerTargetDirectory = 0;
                foreach (string file in files2Copy)
                {
                    string targetFullFilename = Path.Combine(target, Path.GetFileName(file));

                    // Create unique file name from source if the file title exists in target already
                    if (File.Exists(targetFullFilename))
                    {
                        // uniqueFileTitle reserves the new name by creating an empty file, which
                        // is why this copy must be allowed to overwrite.
                        targetFullFilename = uniqueFileTitle(targetFullFilename);
                        File.Copy(file, targetFullFilename, true);
                    }
                    else
                    {
                        // No overwrite here: if the name appeared since the check, the copy throws
                        // instead of replacing it.
                        File.Copy(file, targetFullFilename, false);
                    }

                    numberOfCopiedFilesPerTargetDirectory++;
                } // foreach file
            } // foreach target

            return numberOfCopiedFilesPerTargetDirectory;
        } // copyFiles()

        /// <summary>
        /// Get a unique file title for file.
        /// </summary>
        /// <param name="fileNameA">filename to check the uniqueness of</param>
        /// <returns>A unique filename for this directory.</returns>
        private string uniqueFileTitle(string fileNameA)
        {
            // Try to create the file...
            if (createEmptyFile(fileNameA)) {
                // Called with a name that already exists, this first attempt normally fails, and
                // the numbered names follow.
                return fileNameA;
            }
            
            // Name already exists (or any other IO error) - construct a name until the
            // file does not already exist...
            string absoluteRoot = Path.GetDirectoryName(Path.GetFullPath(fileNameA));
            string absoluteTitle = Path.GetFileNameWithoutExtension(fileNameA);
            string absoluteExtension = Path.GetExtension(fileNameA);

            // Tries suffixes _2 to _998. For example, "field.tem" becomes "field_2.tem", then
            // "field_3.tem".
            for (int i = 2; i < 999; i++) {
                string newFileName = Path.Combine(absoluteRoot, absoluteTitle + string.Format("_{0}", i) + absoluteExtension);
                if (createEmptyFile(newFileName)) {
                    return newFileName;
                }
            }
            // All 997 numbered names were taken or could not be created.
            throw new IOException(string.Format("Unable to create unique file title for '{0}'.", fileNameA));
        } // UniqueFileTitle()


        /// <summary>
        /// Create an empty file, but fail if it already exists.
        /// </summary>
        /// <param name="fileName">file name to check the existence of (or create)</param>
        /// <returns>true if success (file did not previously exist)</returns>
        private bool createEmptyFile(string fileName) {
            try {
                // CreateNew fails if the file exists, so checking and reserving the name happen in
                // one step. Any failure counts as "taken".
                File.Open(fileName, FileMode.CreateNew).Close();
                return true;
            } catch (Exception) {
                return false;
            }
        } // createEmptyFile()
    } // class ConvertISOXML2AirStar
} // namespace AirStar_ISOXML_Konverter
