/*
 * Provides the file, folder and registry helpers used by both conversion directions. Temp
 * directories are created here under the system temp path, and the converters delete them later
 * only after checking that prefix. FileMoveEx returns moved sizes that callers add up and pass to
 * FormatBytes. SaveFileInfo stands in for direct FileInfo construction wherever a path may be
 * malformed. GetIsoDatasetFiles, through tryParseIsoFileTitle, decides which files the ISOXML
 * export deletes from its target directory.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Win32;

namespace AirStar_ISOXML_Konverter
{
    public static class Extensions
    {
        public static string FormatBytes(long bytes)
        {
            string[] Suffix = { "Bytes", "KB", "MB", "GB", "TB" };

            // The value is divided by 1024 until it drops below 1024, moving one suffix up per
            // step. It is then truncated, not rounded, to two decimals and printed in the current
            // culture. For example, 1048575 bytes gives 1023.999 KB, shown as "1023.99 KB" rather
            // than "1 MB".
            float dblSByte = bytes;
            int i = 0;
            while (dblSByte >= 1024 && i < 5)
            {
                dblSByte /= 1024f;
                i++;
            }
            return ((float)(Math.Truncate(dblSByte * 100d) / 100d)).ToString() + " " + Suffix[i];
        } // FormatFileSize

        // Create a file info for file name assuming it may not be existing currently
        public static FileInfo SaveFileInfo(string fileName)
        {
            FileInfo fileInfo = null;
            // Null, malformed or over-long paths yield null instead of an exception, so callers
            // check for null alongside Exists.
            try
            {
                fileInfo = new FileInfo(fileName);
            }
            catch (ArgumentException) { }
            catch (PathTooLongException) { }
            catch (NotSupportedException) { }

            if (fileInfo == null) return null;
            return (fileInfo);
        } // SaveFileInfo()

        // Move file to new name, return size, delete existing file option should be off to give a chance not to kill recent files implicitly
        public static long FileMoveEx(string sourceFile, string targetFile, bool overwriteExisting)
        {
            FileInfo fileInfo = Extensions.SaveFileInfo(sourceFile);
            // A missing source throws rather than returning 0, so callers' byte totals count only
            // real moves.
            if (fileInfo == null || !fileInfo.Exists) throw new FileNotFoundException("Source file '" + sourceFile + "' does not exist.");

            // MoveTo throws when the target exists, so with overwriteExisting the old target is
            // deleted first; with it off, an existing target makes the move fail.
            if (overwriteExisting)
            {
                FileInfo targetFileInfo = Extensions.SaveFileInfo(targetFile);
                if (targetFileInfo != null && targetFileInfo.Exists)
                {
                    targetFileInfo.Delete();
                }
            } // if overwriteExisting

            // Move source file to final target destination
            fileInfo.MoveTo(targetFile);

            // The length is read from the FileInfo of the moved file and added to the caller's
            // byte total.
            return fileInfo.Length;
        } // FileMoveEx()

        public static string CreateTempDirectory()
        {
            // GetTempFileName creates a uniquely named empty file in the temp path. Deleting it
            // and creating a directory of that name keeps the unique name for a folder.
            string tempDir = Path.GetTempFileName();
            File.Delete(tempDir);
            Directory.CreateDirectory(tempDir);
            return (tempDir);
        } // CreateTempDirectory()

        public static string GetLogFilePath()
        {
            // The data directory comes from the process environment, and the log file sits
            // directly inside it.
            var dataDir = Environment.GetEnvironmentVariable("AS2ISO_DATA", EnvironmentVariableTarget.Process);
            return Path.Combine(dataDir, "log4net.log");
        } // GetLogFilePath()

        public static string GetRegistryValueEx(string keyA, string valueA, string defaultValue)
        {
            // Evaluate current user's settings first
            try
            {
                // A value under the current user wins over the machine's. Any registry error falls
                // through to defaultValue.
                using (var key = Registry.CurrentUser.OpenSubKey(keyA))
                {
                    if (key != null)
                    {
                        // "{NULL}" as the GetValue default marks an absent value, so a stored
                        // empty string still counts as found. A stored text of exactly "{NULL}" is
                        // treated as absent.
                        var value = key.GetValue(valueA, "{NULL}").ToString();
                        if (!value.Equals("{NULL}"))
                        {
                            return (value);
                        }
                    }
                }

                // Evaluate machine settings and insert default value
                using (var key = Registry.LocalMachine.OpenSubKey(keyA))
                {
                    if (key != null)
                    {
                        var value = key.GetValue(valueA, "{NULL}").ToString();
                        if (!value.Equals("{NULL}"))
                        {
                            return (value);
                        }
                    }
                }
            } // try
            catch (Exception) { }

            return (defaultValue);
        }

        public static List<String> GetIsoDatasetFiles(string directory)
        {
            List<string> result = new List<string> { };

            // Matching uses only the file title and ignores case. For example, TASKDATA.xml,
            // LINKLIST.xml and PDT00009.xml are listed, but NOTES.xml is not.
            string[] files = Directory.GetFiles(directory, "*." + "xml");
            for (int i = 0; i < files.Length; i++)
            {
                string fileTitleNoExt = System.IO.Path.GetFileNameWithoutExtension(files[i]);
                // All task files start with "TA", i.e. TASKDATA.XML, TAGP####.xml and TASK.XML
                if (fileTitleNoExt.StartsWith("TA", StringComparison.InvariantCultureIgnoreCase))
                {
                    result.Add(files[i]);
                }
                // XML from DELEX drive
                else if (fileTitleNoExt.Equals("LINKLIST", StringComparison.InvariantCultureIgnoreCase))
                {
                    result.Add(files[i]);
                }
                else
                {
                    // Check for other known iso files with 3 character keys and 5 digit numbers, i.e. PDT00009.xml
                    string validTitleKey;
                    int validTitleNumber;
                    if (tryParseIsoFileTitle(fileTitleNoExt, out validTitleKey, out validTitleNumber))
                    {
                        result.Add(files[i]);
                    }
                }
            }

            // Remove all unknown or legacy camera images, i.e. BITMAP_*.BIN
            string[] binFiles = Directory.GetFiles(directory, "*." + "bin");
            // BIN files are listed only in the key-plus-number form, so TLG00001.BIN is collected
            // and BITMAP_1.BIN is left in place.
            for (int i = 0; i < binFiles.Length; i++)
            {
                string validTitleKey;
                int validTitleNumber;
                if (tryParseIsoFileTitle(System.IO.Path.GetFileNameWithoutExtension(binFiles[i]), out validTitleKey, out validTitleNumber))
                {
                    result.Add(binFiles[i]);
                }
            }
            return result;
        }

        private static bool tryParseIsoFileTitle(string titleNoExt, out string retKey, out int retNumber)
        {
            retKey = "";
            retNumber = -1;

            // i.e. GRD00000
            if (string.IsNullOrEmpty(titleNoExt)) return false;
            // A title must be exactly 8 characters: a 3-character key and a 5-character number.
            // For example, "PDT00009" splits into "PDT" and 9, while "TLG-0001" parses to -1 and
            // is rejected.
            if (titleNoExt.Length != 8) return false;
            if (!(int.TryParse(titleNoExt.Substring(3), out retNumber))) return false;
            if (retNumber < 0) return false;
            string keyPart = titleNoExt.Substring(0, 3);

            // Proposals according to the one in ISO file revision 6
            string[] ISO_3_CHAR_KEY_ID = { "GRD", "TLG", "CCG", "CCT", "CLD", "CPC", "CTP", "CTR", "DVC", "FRM", "OTQ", "PDT", "PFD", "PGP", "TSK", "VPN", "WKR" };
            // The key comparison ignores case. On false, retKey stays empty, but retNumber may
            // still hold the parsed number.
            if (ISO_3_CHAR_KEY_ID.Any(k => k.Equals(keyPart, StringComparison.InvariantCultureIgnoreCase)))
            {
                retKey = keyPart;
                return true;
            }

            return false;
        }
    } // public static class Extensions
} // namespace AirStar_ISOXML_Konverter
