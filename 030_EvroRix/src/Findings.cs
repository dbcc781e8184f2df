/*
 * Keeps the list of findings and moves it between memory, numbered Excel workbooks and XML.
 * Findings are matched by Guid Id through linear scans. Each finding holds named content entries,
 * and the content methods find the owning finding through the content's FindingId before acting on
 * those entries. ToExcelFiles writes one workbook per finding plus a version file, and
 * FromExcelFiles reads such a folder back in numeric order. FromXMLFile loads a Findings XML file
 * from a folder or from each of its subfolders, and both loaders clear the collection first.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using System.Collections;
using System.Xml;

namespace EvroRix
{
    public class Findings: Collection<Finding>
    {
        /// <summary>
        /// If the content's finding already exists, it is renamed to the content's GroupName and
        /// becomes a CostObjectFinding, and a copy of the content is appended while its filter
        /// conditions and grid stay as they are. Otherwise a new InputFinding is built from the
        /// content's Id and name, copies of the filter conditions and grid, and an observation
        /// count equal to the grid's row count, or 0 without a grid. In both cases only Description
        /// is taken from the finding argument.
        /// </summary>
        public void AddFindingContent(Finding finding, FindingContent findingContent, GlobalDefinitions.FilterConditions filterConditions, DataTable dataGridTable)
        {
            if (findingContent == null)
            {
                return;
            }

            if (this.Contains(findingContent.FindingId))
            {
                Finding existFinding = GetFinding(findingContent.FindingId);
                existFinding.Name = findingContent.GroupName;
                existFinding.Type = GlobalDefinitions.FindingType.CostObjectFinding;
                existFinding.Description = finding.Description;
                existFinding.FindingContents.Add(findingContent.Name, findingContent.Copy());
            }
            else
            {
                Finding newFinding = new Finding();
                newFinding.Id = findingContent.FindingId;
                newFinding.Type = GlobalDefinitions.FindingType.InputFinding;
                newFinding.FilterConditions = filterConditions.Copy();
                newFinding.DataGridDataTable = dataGridTable == null ? null : dataGridTable.Copy();
                newFinding.Description = finding.Description;
                newFinding.FindingContents.Add(findingContent.Name, findingContent.Copy());
                newFinding.Name = findingContent.Name;

                if (newFinding.DataGridDataTable == null)
                {
                    newFinding.Observations = 0;
                }
                else
                {
                    newFinding.Observations = newFinding.DataGridDataTable.Rows.Count;
                }

                this.Add(newFinding);
            }
        }

        public void RemoveFinding(Finding finding)
        {
            if (finding == null)
            {
                return;
            }
            if (this.Contains(finding.Id))
            {
                Finding existFinding = GetFinding(finding.Id);
                this.Remove(existFinding);
            }
        }

        /// <summary>
        /// An InputFinding is removed whole. A CostObjectFinding loses only the entry stored under
        /// the content's name. An unknown Id or any other type leaves the collection unchanged.
        /// </summary>
        public void RemoveFindingContent(FindingContent findingContent)
        {
            if (findingContent == null)
            {
                return;
            }
            if (this.Contains(findingContent.FindingId))
            {
                Finding existFinding = GetFinding(findingContent.FindingId);
                if (existFinding.Type == GlobalDefinitions.FindingType.InputFinding)
                {
                    this.Remove(existFinding);
                }
                else if (existFinding.Type == GlobalDefinitions.FindingType.CostObjectFinding)
                {
                    existFinding.FindingContents.Remove(findingContent.Name);
                }
            }            
        }

        /// <summary>
        /// The content is matched by Id, not by name, so a renamed content keeps its place: one at
        /// index 2 is removed and its copy is inserted back at index 2 under the new name. If no
        /// entry has that Id, nothing is added, though Name and Description still change.
        /// </summary>
        public void SetFindingContent(Finding finding, FindingContent findingContent)
        {
            if (finding == null || findingContent == null)
            {
                return;
            }

            if (this.Contains(findingContent.FindingId))
            {
                Finding existFinding = GetFinding(findingContent.FindingId);
                existFinding.Description = finding.Description;
                existFinding.Name = finding.Name;

                int foundIndex = -1;
                for (int i=0; i<existFinding.FindingContents.Count; i++)
                {
                    if (((FindingContent)(existFinding.FindingContents[i])).Id == findingContent.Id)
                    {
                        foundIndex = i;
                        existFinding.FindingContents.RemoveAt(i);
                        break;
                    }
                }

                if (foundIndex >= 0)
                {
                    existFinding.FindingContents.Insert(foundIndex, findingContent.Name, findingContent.Copy());
                }
            }
        }
        
        /// <summary>
        /// Returns null for an empty name, an unknown finding Id, or a name that finding does not
        /// hold.
        /// </summary>
        public FindingContent GetFindingContent(Guid findingId, string findingContentName)
        {
            if (String.IsNullOrEmpty(findingContentName))
            {
                return null;
            }

            if (this.Contains(findingId))
            {
                Finding existFinding = GetFinding(findingId);
                if (existFinding.FindingContents.Contains(findingContentName))
                {
                    return (FindingContent)existFinding.FindingContents[findingContentName];
                }
                else
                {
                    return null;
                }
            }
            else
            {
                return null;
            }
        }

        public bool Contains(Guid id)
        {
            return this.Any(item => item.Id == id);
        }

        public Finding GetFinding(Guid id)
        {
            return this.FirstOrDefault(item => item.Id == id);
        }

        /// <summary>
        /// Names are not kept unique, so this returns the first finding with that name, or null if
        /// there is none.
        /// </summary>
        public Finding GetFinding(string findingName)
        {
            return this.FirstOrDefault(item => item.Name == findingName);
        }

        public bool IsFindingNameExist(string findingName)
        {
            return this.Any(item => item.Name == findingName);
        }

        /// <summary>
        /// The source's Finding objects are added themselves, so both collections share them. A
        /// duplicate Id throws when it is reached, and findings added before it stay in the
        /// collection.
        /// </summary>
        public void AddFindings(Findings srcFindings)
        {
            if (srcFindings == null)
            {
                return;
            }

            foreach(Finding finding in srcFindings)
            {
                if (this.Contains(finding.Id))
                {
                    throw new Exception("Existing finding has the same Id.");                    
                }
                else
                {
                    this.Add(finding);
                }
            }
        }

        /// <summary>
        /// Workbooks are named by 1-based position, so the third finding goes to 3.xlsx.
        /// FromExcelFiles sorts on this number. The version file is written last.
        /// </summary>
        public void ToExcelFiles(string findingsPath, bool forCalibrationRun)
        {
            int i = 1;

            foreach (Finding finding in this)
            {
                string excelFileName = Path.Combine(findingsPath, i.ToString()) + ".xlsx";
                finding.ToExcelFile(excelFileName, forCalibrationRun);
                i++;
            }

            string versionFileName = Path.Combine(findingsPath, 
                GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.Version));
            string version = ApplicationSpace.ApplicationInfo.GetVersion();
            File.WriteAllText(versionFileName, version);
        }

        /// <summary>
        /// The collection is cleared before the path is checked, so a false return also leaves it
        /// empty. True means at least one numbered file was loaded.
        /// </summary>
        public bool FromExcelFiles(string findingsPath)
        {
            this.Clear();

            if (String.IsNullOrEmpty(findingsPath))
            {
                return false;
            }
            if (!Directory.Exists(findingsPath))
            {
                return false;
            }

            List<string> files = Directory.GetFiles(findingsPath).ToList();
            
            SortedList sortedList = new SortedList();
            foreach (string file in files)
            {
                string fileName = Path.GetFileName(file);
                // Control files share the folder with the workbooks but hold no findings, so they
                // are skipped.
                if (fileName == GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.MainData) ||
                    fileName == GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.Version) ||
                    fileName == GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.FilterConditionsEXCEL))
                {
                    continue;
                }

                string fileNameWithoutExt = Path.GetFileNameWithoutExtension(file);
                int iTemp = -1;
                // The sort key is the whole name without its extension read as an integer, giving
                // 7 for 7.xlsx. Failing that, it is the part before the first dot, giving 7 for
                // 7.copy.xlsx. Names that yield no integer are skipped.
                if (!int.TryParse(fileNameWithoutExt, out iTemp))
                {
                    int iPos = fileNameWithoutExt.IndexOf(".");
                    if (iPos < 0 || !int.TryParse(fileNameWithoutExt.Substring(0, iPos), out iTemp))
                    {
                        continue;
                    }
                }

                // SortedList orders by the integer key, so 10 comes after 9 rather than after 1.
                // Two files that give the same number make Add throw ArgumentException.
                sortedList.Add(iTemp, file);
            }

            for (int i = 0; i < sortedList.Count; i++)
            {
                Finding finding = new Finding();
                finding.FromExcelFile(sortedList.GetByIndex(i).ToString());
                this.Add(finding);
            }

            if (sortedList.Count > 0)
            {
                return true;
            }
            else
            {
                return false;
            }            
        }

        /// <summary>
        /// With no subfolders, the folder itself is read and the file name is appended without a
        /// separator, so the path must already end in one. Otherwise each subfolder is read in
        /// sorted order with a backslash appended. A missing folder or file leaves the collection
        /// empty or skips that folder.
        /// </summary>
        public void FromXMLFile(string kbFolderPath)
        {
            this.Clear();
            if (String.IsNullOrEmpty(kbFolderPath))
            {
                return;
            }
            if (!Directory.Exists(kbFolderPath))
            {
                return;
            }
            string[] existDirAll = Directory.GetDirectories(kbFolderPath);            
            if (existDirAll.Count() == 0)
            {
                // single file
                string tempDir = kbFolderPath;
                string XMLFile = tempDir + GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.Findings);
                ImportXML(tempDir, XMLFile);
            }
            else
            {
                // multiple files
                Array.Sort(existDirAll);
                foreach (string temp in existDirAll)
                {
                    string tempDir = temp + @"\";
                    string XMLFile = tempDir + GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.Findings);
                    ImportXML(tempDir, XMLFile);
                }
            }
        }
        /// <summary>
        /// Each Finding element under the /Findings root becomes a finding with one content entry.
        /// Guid.Parse throws on a malformed Id attribute. FindingId is set after FromXML so that it
        /// matches the parsed Id, and the finding takes the content's loaded name.
        /// </summary>
        private void ImportXML(string findingDir, string findsFileName)
        {
            if (!Directory.Exists(findingDir))
            {
                return;
            }
            if (!File.Exists(findsFileName))
            {
                return;
            }

            XmlDocument xmlDocFind = new XmlDocument();
            // A null resolver keeps the load from fetching external DTDs or entities that the file
            // references.
            xmlDocFind.XmlResolver = null;
            xmlDocFind.Load(findsFileName);

            XmlNode findNode = xmlDocFind.SelectSingleNode("/Findings");
            XmlNodeList findNodeAll = findNode.SelectNodes("./Finding");
            foreach (XmlNode singleFND in findNodeAll)
            {
                Finding finding = new Finding();
                string id = GlobalDefinitions.GetAttributeValue(singleFND, "Id");
                finding.Id = Guid.Parse(id);

                FindingContent content = new FindingContent(finding.Id);
                content.FromXML(singleFND, findingDir, finding);
                content.FindingId = finding.Id;
                finding.Name = content.Name;
                finding.FindingContents.Add(content.Name, content);
                this.Add(finding);
            }
        }
    }
}
