/*
 * Wraps the Ionic DotNetZip library to unpack an archive into a folder and to pack a list of files
 * into a new archive. Extraction first resolves every entry name against the target folder. If any
 * entry would land outside that folder, it throws before writing anything; otherwise it extracts
 * all entries and overwrites existing files.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Ionic.Zip;

using LaunchPadUtility;

namespace EMViewerLib.DAL
{
    public class DotNetZip : IZipHandler
    {
        /// <summary>
        /// Returns the entry names as they are stored in the archive. The archive location is path
        /// and fileName joined without a separator, so path must already end with one.
        /// </summary>
        public List<string> ExtractFiles(string path, string fileName, string targetPath)
        {
            List<string> extractedFiles = null;

            using (ZipFile zip = ZipFile.Read(path + fileName))
            {
                extractedFiles = zip.EntryFileNames.ToList();

                // The trailing separator makes the prefix test exact. With a base of C:\out\, an
                // entry that resolves to C:\out2\x fails StartsWith, whereas a base of C:\out
                // would have matched it.
                string baseDir = Path.GetFullPath(string.IsNullOrEmpty(targetPath) ? "." : targetPath);
                if (!baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()))
                    baseDir += Path.DirectorySeparatorChar;

                foreach (ZipEntry entry in zip)
                {
                    string destination = Path.GetFullPath(Path.Combine(baseDir, entry.FileName));
                    if (!destination.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase))
                        throw new IOException("Zip entry '" + entry.FileName + "' lies outside the target folder.");
                }

                zip.ExtractAll(targetPath, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently);
            }

            return extractedFiles;
        }

        public void CompressFiles(List<string> filesToAdd, string path, string fileName)
        {
            using (Ionic.Zip.ZipFile zip = new Ionic.Zip.ZipFile())
            {
                // Each file is stored at the archive root, so its folders are dropped.
                foreach (string fileToAdd in filesToAdd)
                    zip.AddFile(fileToAdd, "");

                zip.Save(path + "\\" + fileName);
            }
        }
    }
}
