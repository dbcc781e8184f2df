/*
 * Extracts a zip archive into a target folder, skipping entries whose resolved path falls outside
 * it, and builds archives from a list of files. ExtractFiles first turns the target into a full
 * path ending in a separator, which IsInsideFolder then uses as a prefix.
 */
using System;
using System.IO;
using System.Linq;
using Ionic.Zip;
using System.Collections.Generic;


namespace LaunchPadUtility
{
    public class DotNetZip : IZipHandler
    {
        public List<string> ExtractFiles(string path, string fileName, string targetPath)
        {
            List<string> entries = null;
            // path is joined to fileName with no separator, so it must already end with one.
            using (ZipFile zip = ZipFile.Read(path + fileName))
            {
                // The returned list holds every entry name, including entries the folder check
                // skips.
                entries = zip.EntryFileNames.ToList();
                string baseDir = Path.GetFullPath(string.IsNullOrEmpty(targetPath) ? "." : targetPath);
                // The trailing separator stops a sibling folder such as C:\out2 from passing the
                // prefix test for C:\out.
                if (!baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()))
                {
                    baseDir += Path.DirectorySeparatorChar;
                }
                foreach (ZipEntry entry in zip)
                {
                    if (IsInsideFolder(baseDir, entry.FileName))
                    {
                        entry.Extract(targetPath, ExtractExistingFileAction.OverwriteSilently);
                    }
                }
            }
            return entries;
        }

        private static bool IsInsideFolder(string baseDir, string entryName)
        {
            string fullPath = Path.GetFullPath(Path.Combine(baseDir, entryName));
            return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase);
        }

        public void CompressFiles (List<string> filesToAdd, string path, string fileName)
        {
            using (ZipFile zip = new ZipFile())
            {
                foreach (string file in filesToAdd)
                {
                    // An empty directory path puts each file at the archive root, without its
                    // source folders.
                    zip.AddFile (file, "");
                }
                zip.Save (path + "\\" + fileName);
            }
        }
    }
}
