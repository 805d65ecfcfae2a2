/*
 * Reads a replacement user name and password from a text file whose lines are XORed with a key,
 * using a file name and key kept in static fields. Init or SetFileName places a bare file name in
 * the entry assembly's folder; without them the relative name is resolved against the current
 * directory. When the file is missing or cannot be opened, the caller's values stay unchanged.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;

namespace DebugLibrary
{
    public class AlterCred
    {
        static string mKey = "<XOR_KEY>";
        static string mFileName = "AltCred.txt";

        static public void Init()
        {
            mFileName = System.IO.Path.Combine(GetApplicationFolderName(), Path.GetFileName(mFileName));
        }

        static public void SetFileName(string newName)
        {
            mFileName = newName;
            // Only a name without a folder is moved into the application folder; a name with a
            // folder is kept as given.
            if (Path.GetDirectoryName(mFileName) == "")
            {
                mFileName = System.IO.Path.Combine(GetApplicationFolderName(), Path.GetFileName(mFileName));
            }
        }

        static public void SetKey(string newKey)
        {
            mKey = newKey;
        }

        public static string GetApplicationFolderName()
        {

            // Die Anwendungs-Dll holen
            FileInfo fi = new FileInfo(Assembly.GetEntryAssembly().Location);

            // das Verzeichnis retournieren
            return fi.DirectoryName;
        }


        /// <summary>
        /// Line one becomes the user name and line two the password, both decoded with the key; a
        /// one-line file changes only the user name, and later lines are never read.
        /// </summary>
        public static void GetAlterCredentials(ref string aUsername, ref string aPassWord)
        {
            if (File.Exists(mFileName))
            {
                StreamReader sr = null;
                try
                {
                    sr = new StreamReader(mFileName, Encoding.GetEncoding("windows-1252"));
                }
                catch (Exception)
                {
                    return;
                }

                String line = null;
                int state = 0;
                while ((line = sr.ReadLine()) != null)
                {
                    if (state == 0)
                    {
                        aUsername = XOREncode.XORcoding(line, mKey);
                        state = 1;
                    }
                    else if (state == 1)
                    {
                        aPassWord = XOREncode.XORcoding(line, mKey);
                        state = 2;
                    }

                    if (state == 2)
                        break;
                }
            }
        }
    }

    public static class XOREncode
    {
        public static string XORcoding(string message, string key)
        {
            string reVal = "";
            int index = 0;

            for (int i = 0; i < message.Length; i++)
            {
                // The key repeats over the message: with a 3-character key, message position 4
                // uses key position 1 (4 % 3). XOR with the same key twice restores the text, so
                // this one method both encodes and decodes.
                index = i % key.Length;

                reVal = reVal + ((char)((message.ElementAt(i) ^ key.ElementAt(index)))).ToString();
            }

            return reVal;
        }
    }
}
