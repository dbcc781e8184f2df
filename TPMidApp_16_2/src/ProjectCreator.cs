using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;
using TPMidShared;
using TP = TruePlanningApi_16_2;

namespace TPMidApp_16_2
{
    /// <summary>
    /// Makes a new project file for CreateProject, which TP2016_2 does not answer: CmdData holds
    /// "file;country;escalation;year;metric default", the grid the add-in's Cost Objects sheet
    /// with the headers Level, Name and Cost Object Type in row 0. The row of level 0 names the
    /// project's own top cost object; each other row goes under the last row one level up.
    /// </summary>
    public static class ProjectCreator
    {
        // The texts of TruePlanningXLDomain.Constants' PBS sheet headers (Level, CostObjectName,
        // CostObjectDefName), which this program doesn't reference.
        private const string Level = "Level";
        private const string CostObjectName = "Name";
        private const string CostObjectDefName = "Cost Object Type";

        public static string Create(string data)
        {
            JObject msg = JObject.Parse(data);
            string[] parts = ((string)msg["CmdData"]).Split(';');
            string file = parts[0];
            TP.Application app = new TP.Application();
            TP.Country country = app.Countries.ItemByName(parts[1]);
            TP.GlobalEscalation escalation = null;
            foreach (TP.GlobalEscalation e in app.GlobalEscalations)
            {
                escalation = e.Name == parts[2] ? e : escalation;
            }
            if (country == null || escalation == null)
            {
                throw new ArgumentException("No country " + parts[1] + " or no global escalation set " + parts[2]);
            }
            int year = int.TryParse(parts[3], out int y) ? y : 0;
            TP.Project project = app.NewProject(Path.GetFileNameWithoutExtension(file), country, escalation, Type.Missing, year);

            Dictionary<int, Dictionary<int, object>> rows = new Dictionary<int, Dictionary<int, object>>();
            foreach (JToken t in msg["Grid"])
            {
                int row = (int)t[0];
                if (!rows.ContainsKey(row)) rows[row] = new Dictionary<int, object>();
                rows[row][(int)t[1]] = t[2].ToObject<object>();
            }
            Dictionary<int, object> headers = rows[0];
            int levelCol = headers.First(h => Convert.ToString(h.Value) == Level).Key;
            int nameCol = headers.First(h => Convert.ToString(h.Value) == CostObjectName).Key;
            int defCol = headers.First(h => Convert.ToString(h.Value) == CostObjectDefName).Key;

            List<TP.CostObject> parents = new List<TP.CostObject>();
            foreach (TP.CostObject top in project.CostObjects)
            {
                if (parents.Count == 0) parents.Add(top);
            }
            foreach (int row in rows.Keys.Where(r => r > 0).OrderBy(r => r))
            {
                int level = Convert.ToInt32(rows[row].TryGetValue(levelCol, out object l) ? l : 0);
                string name = Convert.ToString(rows[row].TryGetValue(nameCol, out object n) ? n : null);
                if (level <= 0)
                {
                    parents[0].Name = name;
                    continue;
                }
                TP.CostObject parent = parents[level - 1];
                TP.CostObject co = parent.New(app.CostObjectDefinitions.ItemByName(Convert.ToString(rows[row].TryGetValue(defCol, out object d) ? d : null)), name, TP.InsertAs.Child);
                parents.RemoveRange(level, parents.Count - level);
                parents.Add(co);
            }
            project.Export(Path.GetFileNameWithoutExtension(file), Path.GetDirectoryName(file));
            return file;
        }
    }
}
