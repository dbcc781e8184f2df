/*
 * Holds the definition of one input as settable properties, with a copy constructor, a splitter
 * that fills the Units list from a colon-separated string, and a builder for a findings column
 * header. The header has the form "name (type;unit;Input)". The type token is rewritten through
 * substring replacements, physical types get a unit, and some named inputs are forced to Text or
 * Number. Temporal inputs replace the whole result.
 */
using System.Collections.Generic;

namespace TruePlanningXLDomain {
    public class InputDef {
        public InputDef() {
            Units = new List<string>();
            Calculators = new List<string>();
        }
        /// <summary>
        /// Copies every scalar property and builds Units as a new list, so later changes to the
        /// copy's Units leave the source untouched. Calculators is not assigned here and stays null
        /// on the copy. iV and iV.Units must be non-null, or a NullReferenceException is thrown.
        /// </summary>
        public InputDef(InputDef iV) {
            AllowZero = iV.AllowZero;
            COName = iV.COName;
            DisplayOrder = iV.DisplayOrder;
            COType = iV.COType;
            DataType = iV.DataType;
            DefaultValue = iV.DefaultValue;
            Description = iV.Description;
            DisplayName = iV.DisplayName;
            FamilyName = iV.FamilyName;
            Id = iV.Id;
            InternalName = iV.InternalName;
            IsGlobal = iV.IsGlobal;
            IsRiskInput = iV.IsRiskInput;
            IsRiskInverted = iV.IsRiskInverted;
            IsTemporal = iV.IsTemporal;
            IsSeperator = iV.IsSeperator;
            IsVisible = iV.IsVisible;
            IsYearly = iV.IsYearly;
            MaxValue = iV.MaxValue;
            MinValue = iV.MinValue;
            Name = iV.Name;
            NumDecimals = iV.NumDecimals;
            OptimisticValue = iV.OptimisticValue;
            ParentId = iV.ParentId;
            PessimisticValue = iV.PessimisticValue;
            RiskMethod = iV.RiskMethod;
            ShortName = iV.ShortName;                           
            SpreadTypes = iV.SpreadTypes;
            UnitsStr = iV.UnitsStr;
            DataTypeString = iV.DataTypeString;
            COInternalName = iV.COInternalName;
            SupportRange = iV.SupportRange;
            Units = new List<string>();
            foreach(string s in iV.Units) {
                Units.Add(s);
            }
        }

        /// <summary>
        /// Flags such as AllowZero and the Is* properties are ints. GetFindingsHeader treats
        /// IsTemporal as set only when it equals exactly 1.
        /// </summary>
        public int AllowZero { get; set; }
        public string COName { get; set; }
        public int DisplayOrder { get; set; }
        public string DataType { get; set; }
        public string DefaultValue { get; set; }
        public string Description { get; set; }
        public string DisplayName { get; set; }
        public string FamilyName { get; set; }
        public string Id { get; set; }
        public string InternalName { get; set; }
        public int IsGlobal { get; set; }
        public int IsRiskInput { get; set; }
        public int IsRiskInverted { get; set; }
        public int IsTemporal { get; set; }
        public int IsSeperator { get; set; }
        public int IsVisible { get; set; }
        public int IsYearly { get; set; }
        public double MaxValue { get; set; }
        public double MinValue { get; set; }
        public string Name { get; set; }
        public int NumDecimals { get; set; }
        public double OptimisticValue { get; set; }
        public string ParentId { get; set; }
        public double PessimisticValue { get; set; }
        public string RiskMethod { get; set; }
        public string ShortName { get; set; }                           
        public string SpreadTypes { get; set; }
        public string UnitsStr { get; set; }
        public List<string> Units { get; set; }
        public string COType { get; set; }
        public string DataTypeString { get; set; }
        public List<string> Calculators { get; set; }
        public string COInternalName { get; set; }
        public int SupportRange { get; set; }


        /// <summary>
        /// Uses the Name property as the header's leading text; the overload lets a caller supply
        /// another label.
        /// </summary>
        public string GetFindingsHeader() {
            return GetFindingsHeader(Name);
        }

        public string GetFindingsHeader(string inName) {
            // A null DataTypeString concatenates as empty, giving for example "Cost (;;Input)".
            // The empty slot between the two semicolons is where a unit is inserted later.
            string header = inName + " (" + GetDataTypeString() + ";;Input)";

            // Order matters: "NumberPerSoftwareSize;" must come before "SoftwareSize;". Otherwise
            // it would become "NumberPerNumber;" and stay unmatched. The trailing ';' matches only
            // the end of the type token.
            List<string> keywords = new List<string>()
                {
                    "NumberPerUnitWeight;",
                    "NumberPerSoftwareSize;",
                    "SoftwareSize;",
                    "Software Size;",
                    "HoursPerNumber;",
                    "DefectsPerNumber;",
                    "CurrencyPerNumber;",
                    "Currency;",
                    "CurrencyPerUnitWeight;",
                    "CurrencyPerArea;",
                    "CurrencyPerUnitVolume;",
                    "Monthly;",
                    "CurrencyPerUnitLength;",
                    "CurrencyRate;",
                    "CurrencyPerLength;"
                };

            // Each match turns the type token into Number, so "Size (SoftwareSize;;Input)" becomes
            // "Size (Number;;Input)". Contains and Replace scan the whole header, the name
            // included, and Replace changes every occurrence.
            foreach(string s in keywords) {
                if(header.Contains(s)) {
                    header = header.Replace(s, "Number;");
                }
            }

            // Physical types get a unit in the empty second slot: "Span (Length;;Input)" becomes
            // "Span (Length;ft;Input)". Types already rewritten to Number above, such as
            // CurrencyPerLength, no longer match here.
            if(header.Contains("Length;")) {
                header = header.Replace("Length;", "Length;ft");
            }
            if(header.Contains("Area;")) {
                header = header.Replace("Area;", "Area;ft^2");
            }
            if(header.Contains("Volume;")) {
                header = header.Replace("Volume;", "Volume;ft^3");
            }
            if(header.Contains("Density;")) {
                header = header.Replace("Density;", "Density;lbs/ft^3");
            }
            if(header.Contains("Weight;")) {
                header = header.Replace("Weight;", "Weight;lbs");
            }                                                                
            // These name checks run after the keyword pass, so the "(Number;" prefix only exists
            // when the input's type was one of the keywords. Such an input is then labelled Text.
            if(header.Contains("Component Type (Number;")) {
                header = header.Replace("Component Type (Number;", "Component Type (Text;");
            }
            if (header.Contains("Security Level (Number;")) {
                header = header.Replace("Security Level (Number;", "Security Level (Text;");
            }
            if (header.Contains("No Upgrades (Number;")) {
                header = header.Replace("No Upgrades (Number;", "No Upgrades (Text;");
            }
            if (header.Contains("Upgrade Frequency (Number;")) {
                header = header.Replace("Upgrade Frequency (Number;", "Upgrade Frequency (Text;");
            }
            if (header.Contains("Input Duration (Duration;")) {
                header = header.Replace("Input Duration (Duration;", "Input Duration (Number;");
            }
            // The ft unit was already added above, so "Input Length (Length;;Input)" ends up as
            // "Input Length (Number;ft;Input)".
            if (header.Contains("Input Length (Length;")) {
                header = header.Replace("Input Length (Length;", "Input Length (Number;");
            }
            // A temporal input discards everything built above. For a name "Rate" the result is
            // "Rate(Text;;Input)".
            if(IsTemporal == 1) {
                header = inName + "(Text;;Input)";
            }
            return header;
        }
        /// <summary>
        /// Clears Units and refills it from UnitsStr split on ':', so "ft:m" gives the two entries
        /// ft and m. An empty UnitsStr yields one empty entry. A null UnitsStr throws after Units
        /// has already been cleared.
        /// </summary>
        public void SplitUnitString() {

            Units.Clear();
            string[] s = UnitsStr.Split(':');

            for(int i = 0; i < s.Length; i++) {
                Units.Add(s[i]);
            }

        }

        private string GetDataTypeString() {
            return DataTypeString;
        }

    }
}
