/*
 * Describes one input definition, with its spread settings, identifiers and column position, and
 * starts building a type and unit text from a numeric data type code.
 */
using System;
using System.Linq;
using System.Text;

namespace TPDomain
{
    public class TPInputDef
    {
        public enum TPInputDefSpreadType
        {
            Cumulative,
            Rate,
            Total,
            Undefined
        }

        public string Name { get; set; }
        public string InternalName { get; set; }
        public bool isSpread { get; set; }
        public TPInputDefSpreadType SpreadType { get; set; }
        public string SpreadDistrobution { get; set; }
        public string DefaultValue { get; set; }
        public Guid Id { get; set; }
        public int ColId { get; set; }
        public bool IsUnit { get; set; }
        public String TypeUnitInfo { get; set; }
        /// <summary>
        /// SpreadType is not set here, so it starts as Cumulative, the enum's zero value. ColId
        /// starts at -1 and Id at Guid.Empty, while InternalName, DefaultValue and
        /// SpreadDistrobution stay null.
        /// </summary>
        public TPInputDef()
        {
            Name = string.Empty;
            isSpread = false;
            Id = Guid.Empty;
            ColId = -1;
            IsUnit = false;
            TypeUnitInfo = string.Empty;
        }

        public void SetTypeUnitInfo(int dataType, string inputOrMetric, string symbol, string Country, string year)
        {
            // Codes outside 0 to 29 come back as "Text", the same as code 0.
            string typeStr = TPUtility.GetTPDataType(dataType);

            StringBuilder tui = new StringBuilder();
            tui.Append("(");
            tui.Append(typeStr);
            tui.Append(";");
        }
    }
}
