using System;
using System.IO;
using System.Xml;
using System.Linq;
using System.IO.Compression;
using System.Collections.Generic;

using Ionic.Zip;

namespace TrueViewerDomain
{
    /// <summary>
    /// Event argument containing a message (of type string).
    /// </summary>
    public class TPProjectLogMsgEventArgs : EventArgs
    {
        /// <summary>
        /// Set only through the constructor.
        /// </summary>
        public string msg { get; private set; }

        /// <summary>
        /// Create arguments for the LogMsgEvent
        /// </summary>
        /// <param name="inMsg"></param>
        public TPProjectLogMsgEventArgs(string inMsg)
        {
            msg = inMsg;
        }
    }

    /// <summary>
    /// Unpacks a project archive and reads its cost objects into a PbsElementList. Messages go out
    /// only through TPLogMsgEvent.
    /// </summary>
    public class TPProject
    {
        // Params from the .tpprj file processing
        public string Name { get; set; }
        public string Path { get; set; }
        public string Extension { get; set; }
        public string Version { get; set; }
        public long lastMod { get; set; }

        // Constructor
        public TPProject()
        {
            // Nothing in this class reads or changes Version afterwards.
            Version = "2016";
        }

        /// <summary>
        /// With no handler attached, log messages are dropped.
        /// </summary>
        public EventHandler<TPProjectLogMsgEventArgs> TPLogMsgEvent = null;

        /// <summary>
        /// Returns null when the project version is unsupported. Extraction and XML errors are
        /// logged and rethrown.
        /// </summary>
        public PbsElementList GetPbsFromTpprj(string fileName)
        {
            string xmlFileName = ExtractXmlFile(fileName);
            return GetCOData(xmlFileName, fileName);
        }

        private string ExtractXmlFile(string tpFileName)
        {
            // tempDir and lastStep only feed the error message, recording how far extraction got
            // before a failure.
            string tempDir = "Undefined";
            string lastStep = "Undefined";
            string xmlFileName = string.Empty;

            try
            {
                if (string.IsNullOrEmpty(tpFileName))
                {
                    LogMsg(string.Format("DOM.TPProject.ExtractXmlFile: Emtpy filename cannot process"));
                    // A null or empty name is handed back unchanged, so GetCOData receives it as
                    // the XML path.
                    return tpFileName;
                }

                // Make sure the target directory exists
                string tempPathDir = System.IO.Path.GetTempPath() + @"TrueViewer\";
                if (!Directory.Exists(tempPathDir))
                {
                    Directory.CreateDirectory(tempPathDir);
                }
                tempDir = tempPathDir;
                lastStep = "Created directory";

                // Blast the target directories first
                {
                    // The folder is emptied first so a stale XmlProject.xml from an earlier
                    // archive is never read when this archive lacks one. DotNetZip's ExtractAll
                    // also throws on existing files by default.
                    lastStep = "About to delete temp dir: " + tempPathDir;
                    DirectoryInfo di = new DirectoryInfo(tempPathDir);

                    foreach (FileInfo file in di.GetFiles())
                    {
                        file.Delete();
                    }
                    foreach (DirectoryInfo subDirectory in di.GetDirectories())
                    {
                        subDirectory.Delete(true);
                    }
                }

                // Unzip the file
                lastStep = "About to extract: " + tpFileName;
                // DotNetZip progress text goes to the console, not through LogMsg.
                ReadOptions rOpt = new ReadOptions { StatusMessageWriter = System.Console.Out };
                using (ZipFile zip = ZipFile.Read(tpFileName, rOpt))
                {
                    zip.ExtractAll(tempPathDir);
                }

                // Find the target file
                xmlFileName = tempPathDir + "XmlProject.xml";
                lastStep = "xmlFileName is: " + xmlFileName;
                if (!File.Exists(xmlFileName))
                {
                    string missingFileName = xmlFileName;
                    xmlFileName = string.Empty;
                    throw new Exception(string.Format("xmlFileName: {0} not found as a file: unzip failed for: {1}", missingFileName, tpFileName));
                }
            }
            catch(Exception e)
            {
                // Logs the last step reached, then rethrows keeping the original stack.
                string origMsg = string.Format("DOM.TPProject.ExtractXmlFile Error -- DirName: {0} -- Last step: {1} -- for Project: {2} -- Err: {3}", tempDir, lastStep, tpFileName, e.ToString());
                LogMsg(origMsg);
                throw;
            }
            
            return xmlFileName;
        }

        /// Custom CO: {50a93600-a875-43e0-9fef-70d047a3950b} -- Should not really be in PBS
        /// System Folder CO: {38f2d88f-3743-4ed4-899c-579180b7e040} -- Use for PBS base node
        /// 12.2 vs. 14.2 versions use: 77951AE4-E691-4EE1-B595-BBD6A11776C5
        private PbsElementList GetCOData(string fileName, string projName)
        {
            // Returns the list only if a Project element carries a supported ProductVersionNum.
            // With no Project element, or no such attribute, the result is null.
            bool isSupportedVersion = false;
            string errMsg = string.Empty;

            PbsElementList retVal = new PbsElementList();
            try
            {
                // Fake an element for the PBS base and start with it
                PbsElement pbsRoot = new PbsElement();
                // When called from GetPbsFromTpprj the file is XmlProject.xml, so the root starts
                // as "XmlProject" until a CustomName replaces it.
                pbsRoot.Name = System.IO.Path.GetFileNameWithoutExtension(fileName);
                pbsRoot.Indent = 0;
                pbsRoot.Order = 0;
                // CustomName renames the current element only while its DefinitionName is "System
                // Folder", which this root has.
                pbsRoot.InternalName = "System Folder";
                pbsRoot.DefinitionName = "System Folder";
                retVal.eleList.Add(pbsRoot);
                PbsElement ele = pbsRoot;

                // Only the first DefinitionName and Name after each CostObject are kept. Starting
                // true keeps them from overwriting the root before the first CostObject.
                bool def = true;
                bool name = true;

                using (XmlReader reader = XmlReader.Create(fileName))
                {
                    // The root holds Order 0, so cost objects count from 1 in document order with
                    // no gaps, as BuildTree requires.
                    int order = 1;
                    while (reader.Read())
                    {
                        // Need to find a Project element
                        #region Project
                        if (reader.NodeType == XmlNodeType.Element && reader.Name == "Project")
                        {
                            for (int i = 0; i < reader.AttributeCount; i++)
                            {
                                reader.MoveToAttribute(i);
                                // "12,2,3044,973" is cut to "12,2". Fewer than three parts stops
                                // the scan and leaves the version unsupported.
                                if (reader.Name == "ProductVersionNum") // e.g. "12,2,3044,973"
                                {
                                    string productVersion = reader.Value;
                                    string[] elements = productVersion.Split(',');
                                    // Make sure we actually a valid result
                                    if (elements.Length < 3)
                                        break;
                                    // Just get "12,2"
                                    productVersion = elements[0] + "," + elements[1];
                                    var goodVersions = new List<string>
                                    {
                                        "12,2",
                                        "14,2",
                                        "16,0",
                                        "16,1",
                                        "16,2"
                                    };
                                    if (goodVersions.Contains(productVersion))
                                    {
                                        isSupportedVersion = true;
                                        retVal.eleList[0].Version = productVersion;
                                    }
                                    else
                                    {
                                        errMsg = productVersion; // set this so we can use it outside the loop
                                        // Leaves only the attribute loop; the check below ends the
                                        // read.
                                        break; // done -- not supported version
                                    }
                                }
                            }
                            // Check if this is marginal and bail out
                            if (isSupportedVersion != true)
                            {
                                // Stops reading the whole document, so no further cost objects are
                                // gathered and null is returned.
                                break; // done -- not supported version
                            }
                        }
                        #endregion

                        // Processing -- will skip through this when not a supported version
                        {
                            // Need to find a Custom name, may not exist
                            #region CustomName
                            if (reader.NodeType == XmlNodeType.Element && reader.Name == "CustomName")
                            {
                                // Moves onto the text child; an empty element or any other node
                                // type leaves the name unchanged.
                                reader.Read();
                                if (reader.NodeType == XmlNodeType.Text)
                                {
                                    if (ele.DefinitionName == "System Folder")
                                    {
                                        ele.Name = reader.Value; // re-write the system name
                                    }
                                }
                            }
                            #endregion

                            // Need to find a Cost Object, then unload it's children
                            #region CO then children
                            if (reader.NodeType == XmlNodeType.Element && reader.Name == "CostObject")
                            {
                                ele = new PbsElement();
                                // This is XML nesting depth, so one tree level can add more than
                                // one; only comparisons between indents matter.
                                ele.Indent = reader.Depth;
                                ele.Order = order;
                                order++;

                                def = false;
                                name = false;

                                // Added before its child nodes are read; later branches fill in
                                // this same object.
                                retVal.eleList.Add(ele);
                            }

                            // Need to find a Definition name
                            if (reader.NodeType == XmlNodeType.Element && reader.Name == "DefinitionName" && ele != null && def == false)
                            {
                                reader.Read();
                                if (reader.NodeType == XmlNodeType.Text)
                                {
                                    ele.DefinitionName = reader.Value;
                                    def = true;
                                }
                            }

                            // Need to find a custom name
                            if (reader.NodeType == XmlNodeType.Element && reader.Name == "Name" && ele != null && name == false)
                            {
                                reader.Read();
                                if (reader.NodeType == XmlNodeType.Text)
                                {
                                    ele.Name = reader.Value;
                                    name = true;
                                }
                            }
                            // <Notes><![CDATA[i3d]]></Notes>
                            if (reader.NodeType == XmlNodeType.Element && reader.Name == "Notes")
                            {
                                reader.Read();
                                if (reader.NodeType == XmlNodeType.Text || reader.NodeType == XmlNodeType.CDATA)
                                {
                                    // Each note adds a leading space: a null Note plus "abc"
                                    // becomes " abc".
                                    ele.Note = ele.Note + " " + reader.Value; // This merges all the notes into one string
                                }
                            }
                            #endregion

                            // Need to find an Attribute -- store ITS total + units into the 'Notes' field 
                            // The Units attributes -- the values themselves point to names in the i3d that include commodity name, unit, bucket, etc. 
                            #region Attribute (bucket: Labor, Equipment) For Costobject
                            if (reader.NodeType == XmlNodeType.Element && reader.Name == "Attribute")
                            {
                                // Reads through to the Attribute end tag itself, so the outer loop
                                // resumes after it. Before the first CostObject these values land
                                // on the root's Note.
                                bool eaIter = !reader.IsEmptyElement;
                                while (eaIter)
                                {
                                    reader.Read();
                                    if (reader.NodeType == XmlNodeType.EndElement && reader.Name == "Attribute")
                                    {
                                        eaIter = false; // hit the end element?  Bail out
                                    }

                                    // InternalName, Total and Units are appended to Note in
                                    // document order, each after a space.
                                    if (reader.NodeType == XmlNodeType.Element && reader.Name == "InternalName")
                                    {
                                        reader.Read();
                                        if (reader.NodeType == XmlNodeType.Text)
                                        {
                                            ele.Note = ele.Note + " " + reader.Value; // tpAttrib node has attribute+value, peel it out
                                        }
                                    }
                                    if (reader.NodeType == XmlNodeType.Element && reader.Name == "Total")
                                    {
                                        reader.Read();
                                        if (reader.NodeType == XmlNodeType.Text)
                                        {
                                            ele.Note = ele.Note + " " + reader.Value; // tpAttrib node has attribute+value, peel it out
                                        }
                                    }
                                    if (reader.NodeType == XmlNodeType.Element && reader.Name == "Units")
                                    {
                                        reader.Read();
                                        if (reader.NodeType == XmlNodeType.Text)
                                        {
                                            ele.Note = ele.Note + " " + reader.Value; // tpAttrib node has attribute+value, peel it out
                                        }
                                    }
                                }
                            }
                            #endregion
                        }
                    }
                    reader.Close();
                }
            }
            catch (Exception e)
            {
                string origMsg = string.Format("DOM.TPProject.GetCOData -- Err: {0}", e.ToString());
                LogMsg(origMsg);
                throw; // punt upward
            }

            // inline return value assignment
            if (isSupportedVersion == true)
                return retVal;

            // else:
            LogMsg(string.Format("File: {0} is from an unsupported version of TruePlanning: {1}", projName, errMsg));
            // Null, not an empty list, marks an unsupported version.
            return null;
        }


        /// <summary>
        /// Left behind for the 16.2 comparison to 17.* for the XML to find names, etc.
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        private PbsElementList GetCODataOrig(string fileName)
        {
            PbsElementList retVal = new PbsElementList();

            // Fake an element for the PBS base and start with it
            PbsElement pbsRoot = new PbsElement();
            pbsRoot.Name = System.IO.Path.GetFileNameWithoutExtension(fileName);
            pbsRoot.Indent = 0;
            pbsRoot.Order = 0;
            pbsRoot.InternalName = "System Folder";
            pbsRoot.DefinitionName = "System Folder";
            retVal.eleList.Add(pbsRoot);

            using (XmlReader reader = XmlReader.Create(fileName))
            {
                int order = 1;
                while (reader.Read())
                {

                    #region Big Loop
                    // Need to find a Cost Object, then unload it's children
                    if (reader.NodeType == XmlNodeType.Element && reader.Name == "CostObject")
                    {
                        PbsElement ele = new PbsElement();
                        ele.Indent = reader.Depth;
                        ele.Order = order;
                        order++;

                        // <DefinitionName>Placeholder</DefinitionName>
                        // <DefinitionName>InformalCrssng</DefinitionName>
                        // <DefinitionName>Excavation</DefinitionName> -> but there are nodes for <ShortName> & <ExternalName> & <InternalName> first
                        // We just want to know the overall type of thing this element represents
                        if (reader.ReadToDescendant("DefinitionName"))
                        {
                            reader.Read();
                            if (reader.NodeType == XmlNodeType.Text)
                            {
                                ele.DefinitionName = reader.Value;
                            }
                        }

                        if (reader.ReadToFollowing("Name"))
                        {
                            reader.Read();
                            if (reader.NodeType == XmlNodeType.Text)
                            {
                                ele.Name = reader.Value;
                            }
                        }

                        // Could be just this => <CostObjectOutputs Id="9beac948-0919-41c2-8383-cf0636ccf9e6" />, but has to come after the other two
                        if (reader.ReadToFollowing("CostObjectOutputs"))
                        {
                            if (reader.ReadToFollowing("Notes"))
                            {
                                reader.Read();
                                if (reader.NodeType == XmlNodeType.Text)
                                {
                                    ele.Note = reader.Value;
                                }
                            }
                        }

                        // This is the info used by the UI grid popup
                        retVal.eleList.Add(ele);
                    }
                    #endregion

                }
                reader.Close();
            }

            return retVal;
        }

        /// <summary>
        /// Handlers run synchronously on the calling thread.
        /// </summary>
        private void LogMsg(string inMsg)
        {
            if (TPLogMsgEvent != null)
                TPLogMsgEvent(this, new TPProjectLogMsgEventArgs(inMsg));
        }
    }
}
