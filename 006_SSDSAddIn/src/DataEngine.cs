using System;
using System.Data;

namespace SSDSAddIn
{
    /// <summary>
    /// Where a sheet row goes in the project: its indent and its cost object type.
    /// </summary>
    public class CostObjectInfo
    {
        public int Indent { get; set; }
        public string CostObjectType { get; set; }
    }

    /// <summary>
    /// Places the rows of a hardware SSDS sheet in the project's tree by their WBS numbers.
    /// </summary>
    public class DataEngine
    {
        /// <summary>
        /// The WBS level of a row: the number of parts of its WBS number ("1.2.3" is level 3).
        /// </summary>
        public int GetIndentLevel(DataRow row)
        {
            return row[Constants.XL_WBS].ToString().Trim().Trim('.').Split('.').Length;
        }

        /// <summary>
        /// A row levels below the first row's level sits that many indents below baseIndent; rows
        /// deeper than levelDepth levels stay on the lowest one. A row above the lowest level whose
        /// next row is deeper holds that row, so it is of parentType; every other row is of
        /// lowestType.
        /// </summary>
        public CostObjectInfo GetCostObjectInfo(DataTable table, DataRow row, int baseIndent, int startLevel, int levelDepth, string lowestType, string parentType)
        {
            int lowest = Math.Max(levelDepth, 1) - 1;
            int level = Math.Min(Math.Max(GetIndentLevel(row) - startLevel, 0), lowest);
            int next = table.Rows.IndexOf(row) + 1;
            bool holdsNext = level < lowest && next < table.Rows.Count && GetIndentLevel(table.Rows[next]) - startLevel > level;
            return new CostObjectInfo { Indent = baseIndent + level, CostObjectType = holdsNext ? parentType : lowestType };
        }

        /// <summary>
        /// A sheet's WBS number in the form of the mapping table's keys (see Utils.UnpadWbs).
        /// </summary>
        public string GetAdjustedWBSNo(string wbsNo)
        {
            return Utils.UnpadWbs(wbsNo);
        }
    }
}
