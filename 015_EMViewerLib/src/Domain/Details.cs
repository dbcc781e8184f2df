using System;
using System.Globalization;

namespace EMViewerLib.Domain
{
    /// <summary>
    /// Writes messages of a level ("Normal", "Verbose", ...) to wherever the program keeps its log.
    /// </summary>
    public interface IEMVLog
    {
        void AddMessage(string msg);
        void AddMessage(string msg, string detail);
    }

    /// <summary>
    /// Number parsing shared by the PBS readers: PBS values are stored in English (invariant) form.
    /// </summary>
    public static class Global
    {
        public static readonly NumberStyles NumStyle = NumberStyles.Float | NumberStyles.AllowThousands;
        public static readonly CultureInfo EngCulture = CultureInfo.GetCultureInfo("en-US");
    }

    /// <summary>
    /// One row of the activity table: cost, labor cost and hours as shown, with their raw values.
    /// </summary>
    public class TPActivityDetails
    {
        private readonly string currencySymbol;
        private double rawCost, rawCostLabor, rawLabor;

        public TPActivityDetails(string inCurrencySymbol)
        {
            currencySymbol = inCurrencySymbol ?? string.Empty;
        }

        public string Name { get; set; }

        public string EstimatedCost
        {
            get { return string.Format("{0}{1:N0}", currencySymbol, rawCost); }
            set { rawCost = Parse(value); }
        }

        public string EstimatedCostLabor
        {
            get { return string.Format("{0}{1:N0}", currencySymbol, rawCostLabor); }
            set { rawCostLabor = Parse(value); }
        }

        public string LaborRequirement
        {
            get { return string.Format("{0:N0}", rawLabor); }
            set { rawLabor = Parse(value); }
        }

        private static double Parse(string value)
        {
            double d;
            return double.TryParse(value, out d) ? d : 0.0;
        }

        public void AddValues(double cost, double costLabor, double labor)
        {
            rawCost += cost;
            rawCostLabor += costLabor;
            rawLabor += labor;
        }

        public double GetRawEstimatedCost() { return rawCost; }
        public double GetRawEstimatedCostLabor() { return rawCostLabor; }
        public double GetRawLaborRequirement() { return rawLabor; }
    }

    public class TPMetricDetails
    {
        public string Name { get; set; }
        public string Unit { get; set; }
        public string Value { get; set; }
    }

    public class TPNoteDetail
    {
        public string Note { get; set; }
    }

    public class TPInput
    {
        public string Name { get; set; }
        public string Unit { get; set; }
        public string Value { get; set; }
        public string Note { get; set; }
    }

    /// <summary>
    /// A kind of cost object offered by the back end, with its icon.
    /// </summary>
    public class CostObjectDefinition
    {
        public string Name { get; set; }
        public string InternalName { get; set; }
    }

    /// <summary>
    /// How one row of the output grid is shown: bold for cost objects, a colour after how much of
    /// the row's cost is mapped.
    /// </summary>
    public class DataFormatInfo
    {
        public enum MappingColor
        {
            None,
            Unmapped,
            Partial,
            Full,
            Over
        }

        public int rowId { get; set; }
        public int colId { get; set; }
        public bool bold { get; set; }
        public MappingColor color { get; set; }

        public void SetColorBasedOnPercent(CostBucket cb)
        {
            double p = Math.Max(cb.LaborPercent, cb.NonLaborPercent);
            if (p <= 0.0) color = MappingColor.Unmapped;
            else if (p < 99.99) color = MappingColor.Partial;
            else if (p <= 100.01) color = MappingColor.Full;
            else color = MappingColor.Over;
        }
    }

    /// <summary>
    /// A WBS id such as "1.2.10" compared number by number, so that 1.2 sorts before 1.10. Ids
    /// with a part that is not a number are not comparable.
    /// </summary>
    public class ComparableMappingItemId : IComparable<ComparableMappingItemId>
    {
        private readonly int[] parts;

        public ComparableMappingItemId(string id)
        {
            Id = id;
            string[] s = (id ?? string.Empty).Split('.');
            parts = new int[s.Length];
            for (int i = 0; i < s.Length; i++)
            {
                if (!int.TryParse(s[i], out parts[i])) { parts = null; break; }
            }
        }

        public string Id { get; private set; }

        public bool IsComparable() { return parts != null; }

        public int CompareTo(ComparableMappingItemId other)
        {
            for (int i = 0; i < Math.Min(parts.Length, other.parts.Length); i++)
                if (parts[i] != other.parts[i]) return parts[i].CompareTo(other.parts[i]);
            return parts.Length.CompareTo(other.parts.Length);
        }
    }

    public class TPProject_ProjectClosedArgs : EventArgs
    {
        public TPProject_ProjectClosedArgs(TPProject project) { Project = project; }
        public TPProject Project { get; private set; }
    }

    public class TPProject_ProjectClosingArgs : EventArgs
    {
        public TPProject_ProjectClosingArgs(TPProject project) { Project = project; }
        public TPProject Project { get; private set; }
    }

    public class TPProject_ProjectDirtyStatusArgs : EventArgs
    {
        public TPProject_ProjectDirtyStatusArgs(bool isDirty) { IsDirty = isDirty; }
        public bool IsDirty { get; private set; }
    }
}
