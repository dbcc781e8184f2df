using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using SpreadsheetGear;
using TruePlanningApi_16_2;
using TrueBOE.Model;

namespace TrueBOE
{
    /// <summary>
    /// The rest of the data engine: the grid reader, the clearing of the sheets a load makes, and
    /// the ProPricer import files beside the direct-rate (.ddr) writer.
    /// </summary>
    public partial class DataEngine
    {
        private TPApiSupport_16_2.TPApiSupport _tpApiSupport;

        /// <summary>
        /// Deletes the mapping, activity and other sheets of an earlier load; the primary sheets
        /// (direct rates, burden rates, main data) stay and are refilled.
        /// </summary>
        private void ClearNonPrimaryWorksheets()
        {
            var primaryNames = new HashSet<string>(_reportDataSource.GetPrimaryDataTables().Select(t => t.TableName), StringComparer.OrdinalIgnoreCase);
            IWorksheets worksheets = _reportDataSource.Workbook.Worksheets;
            for (int i = worksheets.Count - 1; i >= 0; i--)
            {
                if (!primaryNames.Contains(worksheets[i].Name) && worksheets.Count > 1)
                {
                    worksheets[i].Delete();
                }
            }
        }

        /// <summary>
        /// Writes the task (WBS) file: one quoted line a WBS element of the mapping, with its id,
        /// name and indent. Each element becomes a task whose resources are the mapping items under
        /// it that carry a resource.
        /// </summary>
        private void ExportProPricerTskFile(string tskFileName, List<Task> tasks)
        {
            var lines = new List<string> { "\"WBS\",\"Description\",\"Indent\"" };
            foreach (DataRow row in _reportDataSource.ResourceMappingDataTable.Rows)
            {
                string itemId = row[NameDefinition.MappingItemID].ToString();
                if (row[NameDefinition.ResourceID].ToString() != string.Empty || tasks.Any(t => t.Id == itemId))
                {
                    continue;
                }
                var task = new Task
                {
                    Id = itemId,
                    Name = row[NameDefinition.MappingItemName].ToString(),
                    Indent = row[NameDefinition.MappingItemIndent] == DBNull.Value ? 0 : Convert.ToInt32(row[NameDefinition.MappingItemIndent]),
                };
                foreach (var kvp in _reportDataSource.ResourceMappingDataMappingItemIdToRowsDict)
                {
                    if (kvp.Key.StartsWith(CommonUtilities.GetStartWithString(itemId)) && kvp.Key.Count(ch => ch == '.') == itemId.Count(ch => ch == '.') + 1
                        && kvp.Value.Any(r => r[NameDefinition.ResourceID].ToString() != string.Empty))
                    {
                        task.ResourceIds.Add(kvp.Key);
                    }
                }
                tasks.Add(task);
                lines.Add($"\"{task.Id}\",\"{task.Name}\",\"{task.Indent}\"");
            }
            File.WriteAllLines(tskFileName, lines);
        }

        /// <summary>
        /// Writes the resource list: one Resource element a TruePlanning resource of the tasks, with
        /// the ProPricer id it gets (R1, R2, ...), which projectIdToResourceIdDict records.
        /// </summary>
        private void ExportProPricerResourceXMLFile(string resXMLFileName, Project project, List<Task> tasks, Dictionary<string, string> projectIdToResourceIdDict)
        {
            var resources = new XElement("Resources", new XAttribute("Project", project.Name));
            foreach (DataRow row in tasks.SelectMany(t => t.ResourceIds).Distinct()
                .SelectMany(id => _reportDataSource.ResourceMappingDataMappingItemIdToRowsDict[id]))
            {
                string resourceId = row[NameDefinition.ResourceID].ToString();
                if (resourceId == string.Empty || projectIdToResourceIdDict.ContainsKey(resourceId))
                {
                    continue;
                }
                string proPricerId = "R" + (projectIdToResourceIdDict.Count + 1);
                projectIdToResourceIdDict.Add(resourceId, proPricerId);
                resources.Add(new XElement("Resource",
                    new XAttribute("Id", proPricerId),
                    new XAttribute("Name", row[NameDefinition.ResourceName].ToString()),
                    new XAttribute("WorkCategory", row[NameDefinition.ResourceType].ToString())));
            }
            new XDocument(resources).Save(resXMLFileName);
        }

        /// <summary>
        /// Writes the burden rates: one quoted line a burden pool of the direct-rate file and rate
        /// input, with its rate of each year from the Burden Rates table. The pools are named as
        /// the .ddr writer names them: per mapped resource item in WBSActRes mode, otherwise per
        /// worksheet-set resource row.
        /// </summary>
        private void ExportProPricerBurdenRateFile(string burFileName, Project project, List<Task> tasks, Dictionary<Tuple<string, string, string>, SortedDictionary<DateTime, List<Tuple<int, double>>>> resIdToResInfoDict)
        {
            DataTable burdenRates = _reportDataSource.BurdenRatesDataTable;
            var pools = new List<Tuple<string, IEnumerable<DataRow>>>();
            if (_reportConfiguration.UserConfiguration.Options.WBSActRes)
            {
                foreach (var key in resIdToResInfoDict.Keys)
                {
                    var resourceIds = _reportDataSource.ResourceMappingDataMappingItemIdToRowsDict[key.Item1].Select(r => r[NameDefinition.ResourceID].ToString()).ToList();
                    pools.Add(Tuple.Create<string, IEnumerable<DataRow>>($"{key.Item2}_{NameDefinition.BurdenPool}", burdenRates.AsEnumerable().Where(r => resourceIds.Contains(r[NameDefinition.ResourceID].ToString()))));
                }
            }
            else
            {
                int ctr = 1;
                string curWksht = string.Empty;
                foreach (DataRow row in _reportDataSource.WorksheetSetsDataTable.Rows)
                {
                    if (row[NameDefinition.WS_Resource] == DBNull.Value)
                    {
                        continue;
                    }
                    if (curWksht != row[NameDefinition.WS_Worksheet].ToString())
                    {
                        curWksht = row[NameDefinition.WS_Worksheet].ToString();
                        ctr = 1;
                    }
                    string resource = row[NameDefinition.WS_Resource].ToString();
                    pools.Add(Tuple.Create<string, IEnumerable<DataRow>>($"{curWksht}_{ctr}_{resource}_{NameDefinition.BurdenPool}", burdenRates.AsEnumerable().Where(r => r[NameDefinition.WorksheetResourceName].ToString() == resource)));
                    ctr++;
                }
            }

            List<DataColumn> yearColumns = burdenRates.Columns.Cast<DataColumn>().Where(c => int.TryParse(c.ColumnName, out _)).ToList();
            var lines = new List<string> { "\"Burden Pool\",\"Rate Input\"," + string.Join(",", yearColumns.Select(c => $"\"{c.ColumnName}\"")) };
            foreach (var pool in pools)
            {
                foreach (DataRow row in pool.Item2)
                {
                    lines.Add($"\"{pool.Item1}\",\"{row[NameDefinition.WorksheetResourceInput]}\"," +
                        string.Join(",", yearColumns.Select(c => $"\"{Convert.ToString(row[c], CultureInfo.InvariantCulture)}\"")));
                }
            }
            File.WriteAllLines(burFileName, lines);
        }

        /// <summary>
        /// Writes the time-phased data: one line a task, resource and month, with the hours and
        /// cost of the main data rows of the task's resources, each share weighted by the
        /// resource's percentage assigned.
        /// </summary>
        private void ExportProPricerCsvFile(string csvFileName, List<Task> tasks, Dictionary<string, string> projectIdToResourceIdDict)
        {
            var lines = new List<string> { "\"WBS\",\"Resource\",\"Period\",\"Hours\",\"Cost\"" };
            foreach (Task task in tasks)
            {
                foreach (DataRow mapping in task.ResourceIds.SelectMany(id => _reportDataSource.ResourceMappingDataMappingItemIdToRowsDict[id]))
                {
                    string resourceId = mapping[NameDefinition.ResourceID].ToString();
                    if (!projectIdToResourceIdDict.ContainsKey(resourceId) || !_reportDataSource.MainDataResourceIdToRowsDict.ContainsKey(resourceId))
                    {
                        continue;
                    }
                    double share = mapping[NameDefinition.PercentageAssigned] == DBNull.Value ? 1 : Convert.ToDouble(mapping[NameDefinition.PercentageAssigned]);
                    foreach (DataRow row in _reportDataSource.MainDataResourceIdToRowsDict[resourceId])
                    {
                        double hours = row[NameDefinition.Hours] == DBNull.Value ? 0 : Convert.ToDouble(row[NameDefinition.Hours]) * share;
                        double cost = row[NameDefinition.Cost] == DBNull.Value ? 0 : Convert.ToDouble(row[NameDefinition.Cost]) * share;
                        lines.Add(string.Format(CultureInfo.InvariantCulture, "\"{0}\",\"{1}\",\"{2:MM/dd/yyyy}\",\"{3}\",\"{4}\"",
                            task.Id, projectIdToResourceIdDict[resourceId], (DateTime)row[NameDefinition.Period], hours, cost));
                    }
                }
            }
            File.WriteAllLines(csvFileName, lines);
        }
    }
}
