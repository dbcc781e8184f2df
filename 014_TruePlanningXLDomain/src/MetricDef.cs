/*
 * Holds the definition of one metric as settable properties, with a copy constructor and a builder
 * for a findings column header of the form "name (type;unit;Metric)". The header follows the same
 * keyword-to-Number and unit-suffix rules as the input definition. Afterwards it retypes only the
 * Output Duration and Output Length headers, and it has no Text or temporal overrides.
 */
using System.Collections.Generic;

namespace TruePlanningXLDomain {
    public class MetricDef {
        public MetricDef() {
        }
        /// <summary>
        /// Copies all thirteen properties one by one, and all of them are scalars or strings. inD
        /// must be non-null.
        /// </summary>
        public MetricDef(MetricDef inD) {
            COType = inD.COType;
            DisplayOrder = inD.DisplayOrder;
            DataType = inD.DataType;
            Description = inD.Description;
            Id = inD.Id;
            InternalName = inD.InternalName;
            IsSeparator = inD.IsSeparator;
            IsVisible = inD.IsVisible;
            Name = inD.Name;
            NumDecimals = inD.NumDecimals;
            ParentId = inD.ParentId;            
            ShortName = inD.ShortName;            
            DataTypeString = inD.DataTypeString;
        }

        public string COType { get; set; }
        public int DisplayOrder { get; set; }
        public string DataType { get; set; }
        public string Description { get; set; }
        public string Id { get; set; }
        public string InternalName { get; set; }
        public int IsSeparator { get; set; }
        public int IsVisible { get; set; }
        public string Name { get; set; }
        public int NumDecimals { get; set; }
        public string ParentId { get; set; }
        public string ShortName { get; set; }
        public string DataTypeString { get; set; }


        public string GetFindingsHeader() {
            return GetFindingsHeader(Name);
        }

        public string GetFindingsHeader(string inName) {
            // A null DataTypeString concatenates as empty, giving for example "Load (;;Metric)".
            string header = inName + " (" + GetDataTypeString() + ";;Metric)";

            // Each token ends in ';' so that it matches the end of the type token. A match becomes
            // Number, so "Effort (HoursPerNumber;;Metric)" becomes "Effort (Number;;Metric)".
            // Longer tokens must stay ahead of the shorter tokens they contain.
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

            foreach(string s in keywords) {
                if(header.Contains(s)) {
                    header = header.Replace(s, "Number;");
                }
            }

            // Unit suffixes fill the empty slot, so "Mass (Weight;;Metric)" becomes "Mass
            // (Weight;lbs;Metric)".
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

            // Output Duration has no unit and becomes "Output Duration (Number;;Metric)". Output
            // Length has already gained ft, so it ends up as "Output Length (Number;ft;Metric)".
            if(header.Contains("Output Duration (Duration;")) {
                header = header.Replace("Output Duration (Duration;", "Output Duration (Number;");
            }
            if (header.Contains("Output Length (Length;")) {
                header = header.Replace("Output Length (Length;", "Output Length (Number;");
            }            
            return header;
        }

        private string GetDataTypeString() {
            return DataTypeString;
        }
    }
}
