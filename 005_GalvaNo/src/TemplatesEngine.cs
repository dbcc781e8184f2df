/*
 * Builds lists of cloud templates and keeps a local folder of preview images in step with them.
 * GetTemplates reads an XML index and keeps the templates whose required app version the running
 * tool meets. It deletes cached images that are outdated or no longer listed, downloads missing
 * ones in one batch and loads each into its template. ListTemplate instead lists cloud objects
 * directly and filters them by category and keyword metadata, with GetTemplateContent mapping each
 * object to a Template, and DownloadTemplate fetches a chosen template file. All cloud access goes
 * through Globals.CloudDrive.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;

using AldaVio.Cloud;
using System.Xml.Serialization;
using System.Drawing.Imaging;

namespace GalvaNo
{
    public class TemplatesEngine
    {
        /// <summary>
        /// Returns an empty list without touching the image cache when an argument is missing, the
        /// index file does not exist or no template passes the version check. Cached images are
        /// named by template name and version, while the cloud key carries only the name, so a
        /// version change in the index makes the same cloud object download again.
        /// </summary>
        public static List<Template> GetTemplates(string templatesIndexFile, string appVersion, string imageCacheFolderPath)
        {
            List<Template> templates = new List<Template>();
            if (String.IsNullOrEmpty(templatesIndexFile) || String.IsNullOrEmpty(imageCacheFolderPath))
            {
                return templates;
            }

            if (!File.Exists(templatesIndexFile))
            {
                return templates;
            }
            if (!File.Exists(imageCacheFolderPath))
            {
                Directory.CreateDirectory(imageCacheFolderPath);
            }

            
            using (XmlReader reader = XmlReader.Create(templatesIndexFile))
            {
                reader.MoveToContent();

                while (reader.Read())
                {
                    if (reader.NodeType == XmlNodeType.Element)
                    {
                        if (reader.Name == "Template")
                        {
                            Template template = new Template();

                            // FromXML reads the element's contents first; Type and Value are set
                            // afterwards, so Value is always the name plus the template extension.
                            template.FromXML(reader);

                            template.Type = Globals.TEMPLATE_TYPE.ONLINE;
                            template.Value = template.Name + Globals.TemplateExtension;

                            // A template whose index entry needs a newer app than appVersion is
                            // left out of both the result and the image sync.
                            if (CheckCloudTemplateAppVersion(appVersion,  template.AppVersion))
                            {
                                templates.Add(template);
                            }
                        }
                    }
                }
            }

            if (templates.Count == 0)
            {
                return templates;
            }

            List<string> localImageFiles = (from n in Directory.GetFiles(imageCacheFolderPath, "*.png", SearchOption.TopDirectoryOnly) select n).ToList();
            Dictionary<string, string> cloudImageFilesMap = new Dictionary<string, string>(); //key cloudObject key, value local path

            // With no cached .png files, every listed template's image is queued for download.
            if (localImageFiles.Count == 0)
            {
               foreach (Template template in templates)
               {
                   string cloudKey = GetImageFileKey(template.Name);
                   string destination = GetImageFileDestination(imageCacheFolderPath, template.Name, template.Version);
                   // The key comes from the name alone, so two templates with the same name make
                   // Add throw ArgumentException.
                   cloudImageFilesMap.Add(cloudKey, destination);
               }
            }
            else
            {
                List<string> imageFilesToDelete = new List<string>();
                // Maps each template name to the version parsed from its cached file name.
                Dictionary<string, int> localImageFilesNameVersionMap = GetLocalImageFilesNameVersionDict(imageCacheFolderPath);
                foreach (Template t in templates)
                {                    
                    string cloudKey = GetImageFileKey(t.Name);
                    string destination = GetImageFileDestination(imageCacheFolderPath, t.Name, t.Version);

                    // A cached image with the current version is kept and not downloaded; one with
                    // a different version is deleted and the current version queued.
                    if (localImageFilesNameVersionMap.ContainsKey(t.Name))
                    {                        
                        if (localImageFilesNameVersionMap[t.Name] != t.Version)
                        {
                            string localPath = GetImageFileDestination(imageCacheFolderPath, t.Name, localImageFilesNameVersionMap[t.Name]);
                            imageFilesToDelete.Add(localPath);
                            cloudImageFilesMap.Add(cloudKey, destination);
                        }
                    }
                    else
                    {
                        cloudImageFilesMap.Add(cloudKey, destination);
                    }
                }

                // Cached images whose template is no longer listed are deleted as well.
                foreach(KeyValuePair<string, int> pair in localImageFilesNameVersionMap)
                {
                    if(templates.Find(x=>x.Name == pair.Key) == null)
                    {
                        string imageFileToDeletePath = GetImageFileDestination(imageCacheFolderPath, pair.Key, pair.Value);
                        imageFilesToDelete.Add(imageFileToDeletePath);
                    }
                }
                DeleteLocalImageFiles(imageFilesToDelete);
            }

            // Downloads every queued cloud key to its mapped local path in a single call.
            Globals.CloudDrive.GetFiles(cloudImageFilesMap);

            foreach (Template template in templates)
            {
                string imageFileDestination = GetImageFileDestination(imageCacheFolderPath, template.Name, template.Version);
                if (System.IO.File.Exists(imageFileDestination))
                {
                    try
                    {
                        // The image is copied into a new Bitmap and the file-backed one is
                        // disposed, so the cache file is not held open and can be deleted or
                        // replaced later.
                        using (Bitmap src = new Bitmap(imageFileDestination))
                        {
                            Image copy = new Bitmap(src);
                            template.Image = copy;
                        }
                    }
                    //image failed to load for some reason
                    catch
                    {
                        //try again
                        string cloudKey = GetImageFileKey(template.Name);
                        string destination = GetImageFileDestination(imageCacheFolderPath, template.Name, template.Version);
                        // The unreadable cache file is deleted and fetched again to the same path.
                        System.IO.File.Delete(imageFileDestination);
                        Globals.CloudDrive.GetFile(cloudKey, destination);
                    }
                }
                else
                {
                    // A template whose image is still missing after the download gets the built-in
                    // default picture.
                    template.Image = Properties.Resources.defaultTemplate;
                }
            }
            return templates;
        }
        
        /// <summary>
        /// Deletes each listed path; a null list does nothing.
        /// </summary>
        private static void DeleteLocalImageFiles(List<string> imageFilesToDelete)
        {
            if (imageFilesToDelete == null)
            {
                return;
            }
            foreach (string imageFileToDelete in imageFilesToDelete)
            {
                File.Delete(imageFileToDelete);
            }
        }

        /// <summary>
        /// Reads cached file names of the form name.version.png. Example: "Report.3.png" becomes
        /// "Report.3" without its extension, the last dot is at index 6, so the name is "Report"
        /// and the one-character tail "3" parses to version 3. Files whose tail is not an integer
        /// are skipped, and an empty or missing folder gives an empty map.
        /// </summary>
        private static Dictionary<string, int> GetLocalImageFilesNameVersionDict(string imageCacheFolderPath)
        {
            Dictionary<string, int> imageFileMap = new Dictionary<string, int>();

            if (String.IsNullOrEmpty(imageCacheFolderPath))
            {
                return imageFileMap;
            }
            if (!Directory.Exists(imageCacheFolderPath))
            {
                return imageFileMap;
            }
            List<string> localImageFiles = (from n in Directory.GetFiles(imageCacheFolderPath, "*.png", SearchOption.TopDirectoryOnly) select n).ToList();
            int targetVersion = 0;
            foreach (string imageFilePath in localImageFiles)
            {
                var imageNamwWithoutExtension = Path.GetFileNameWithoutExtension(imageFilePath);
                var lastDot = imageNamwWithoutExtension.LastIndexOf('.');
                string templateName = imageNamwWithoutExtension.Substring(0, lastDot);
                if (int.TryParse(imageNamwWithoutExtension.Substring(lastDot+1, imageNamwWithoutExtension.Length -1 -lastDot), out targetVersion))
                {
                    imageFileMap.Add(templateName, targetVersion);
                }
            }

            return imageFileMap;
        }

        /// <summary>
        /// Cloud key for a template's image is the name plus the image extension with no version,
        /// or an empty string for an empty name.
        /// </summary>
        private static string GetImageFileKey(string templateName)
        {
            if (String.IsNullOrEmpty(templateName))
            {
                return "";
            }
            return templateName + Globals.ImageExtension;
        }

        /// <summary>
        /// Local cache path, such as Report.3 plus the image extension inside the folder for
        /// version 3; empty when the folder or the name is empty.
        /// </summary>
        private static string GetImageFileDestination(string imageCacheFolderPath, string templateName, int templateVersion)
        {
            if (String.IsNullOrEmpty(imageCacheFolderPath) || String.IsNullOrEmpty(templateName))
            {
                return "";
            }
            return Path.Combine(imageCacheFolderPath, templateName + "." + templateVersion.ToString() + Globals.ImageExtension);
        }


        //appVersion : template tool app version. (a.b.c.d)
        //cloudAppVersion : (a.b.c.d)
        //if appVersion >= cloudAppVersion return true, otherwise return false
        private static bool CheckCloudTemplateAppVersion(string appVersion, string appVersionOnClound)
        {
            if (String.IsNullOrEmpty(appVersion) || String.IsNullOrEmpty(appVersionOnClound))
            {
                return false;
            }
            // Both strings must have exactly four dot-separated parts; any other shape returns
            // false.
            var appVersionList = appVersion.Split('.').ToList();
            var appVersionOnCloudList = appVersionOnClound.Split('.').ToList();

            if (appVersionList.Count != 4 || appVersionOnCloudList.Count != 4)
            {
                return false;
            }

            for (int i = 0; i < appVersionList.Count; ++i)
            {
                int version = Convert.ToInt32(appVersionList[i]);
                int verisonOnCloud =Convert.ToInt32(appVersionOnCloudList[i]);
                if (version > verisonOnCloud)
                {
                    return true;
                }
                else if (version < verisonOnCloud)
                {
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// Uses Value both as the cloud key and as the file name under the download folder, then
        /// sets the file's write time to LastUsedTime so the two agree.
        /// </summary>
        public static void DownloadTemplate(Template template)
        {
            string localPath = Path.Combine(Globals.TemplatesLocation.TemplateDownloadLocation, template.Value);

            Globals.CloudDrive.GetFile(template.Value, localPath);
            template.LocalPath = localPath;
            template.LastUsedTime = DateTime.Now;
            File.SetLastWriteTime(localPath, template.LastUsedTime);

            return;
        }

        /// <summary>
        /// Returns null when the cloud has no objects with the template or image extension, but an
        /// empty list when objects exist and none match. An object matches when the category test
        /// passes and the selection's keywords are empty, appear in its keywords metadata, or occur
        /// in its name ignoring case.
        /// </summary>
        public static List<Template> ListTemplate(Selection selection)
        {
            List<CloudObject> cloudObjects = Globals.CloudDrive.ListBucketObjects(Globals.TemplateExtension, Globals.ImageExtension);

            if (cloudObjects == null || cloudObjects.Count == 0)
            {
                return null;
            }

            List<Template> templates = new List<Template>();

            foreach (CloudObject cloudObject in cloudObjects)
            {
                bool isMatched = false;

                // Metadata is read through user-metadata keys of the x-amz-meta- form.
                string category = cloudObject.GetMetaData("x-amz-meta-category");
                string keywords = cloudObject.GetMetaData("x-amz-meta-keywords");

                // The localized "All Categories" label turns category filtering off. Any other
                // label is looked for in the object's category list, lower-cased and compared
                // ignoring case, and an object without a category never matches it.
                if (selection.Category == Globals.GetDisplayName(26454,"All Categories"))
                {
                    if (selection.Keywords.Length == 0)
                    {
                        isMatched = true;
                    }
                    else if (Globals.ListContains(keywords.Split(Globals.SPLIT_SEPARATOR).ToList(), selection.Keywords, StringComparison.OrdinalIgnoreCase))
                    {
                        isMatched = true;
                    }                    
                    else if (cloudObject.Name.IndexOf(selection.Keywords,StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        isMatched = true;
                    }
                }
                else if (!String.IsNullOrEmpty(category) && Globals.ListContains(category.ToLower().Split(Globals.SPLIT_SEPARATOR).ToList(), selection.Category, StringComparison.OrdinalIgnoreCase))
                {
                    if (selection.Keywords.Length == 0)
                    {
                        isMatched = true;
                    }
                    else if(Globals.ListContains(keywords.Split(Globals.SPLIT_SEPARATOR).ToList(), selection.Keywords, StringComparison.OrdinalIgnoreCase))
                    {
                        isMatched = true;
                    }                    
                    else if (cloudObject.Name.IndexOf(selection.Keywords, StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        isMatched = true;
                    }
                }

                if (isMatched == true)
                {
                    Template template = GetTemplateContent(cloudObject);
                    templates.Add(template);
                }
            }

            return templates;
        }



        /// <summary>
        /// Copies name, path, size and the metadata fields into a new Template of type DOWNLOADED.
        /// The object's image is cloned so the template has its own Image; without one the built-in
        /// default picture is used.
        /// </summary>
        public static Template GetTemplateContent( CloudObject cloudObject)
        {
            Template template = new Template();

            template.Name = cloudObject.Name;
            template.Value = cloudObject.Path;
            template.Size = Globals.GetFileSize(cloudObject.FileByteSize);
            template.Type = Globals.TEMPLATE_TYPE.DOWNLOADED;
            template.Title = cloudObject.GetMetaData("x-amz-meta-title");
            template.Subject = cloudObject.GetMetaData("x-amz-meta-subject");
            template.Author = cloudObject.GetMetaData("x-amz-meta-author");
            template.Manager = cloudObject.GetMetaData("x-amz-meta-manager");
            template.Company = cloudObject.GetMetaData("x-amz-meta-company");
            template.Category = cloudObject.GetMetaData("x-amz-meta-category");
            template.Keywords = cloudObject.GetMetaData("x-amz-meta-keywords");
            template.Description = cloudObject.GetMetaData("x-amz-meta-description");
            if (cloudObject.Image != null)
            {
                template.Image = (Image)cloudObject.Image.Clone();
            }
            else
            {
                template.Image = Properties.Resources.defaultTemplate;
            }
            return template;
        }
    }
}
