/*
 * Holds an Excel add-in's user preferences and turns them into a single XML document and back
 * again. GetPreferencesAsXml writes one IncludeFeature element per boolean flag, plus the version
 * string, then one calibration group, then one element per entry of the four ordered selection
 * maps. LoadFromXml reads that same layout back: flags go through SetIncludeValue, calibration
 * values are parsed, and the selection maps are rebuilt from scratch. The remaining methods let
 * callers replace or query the temporal-input and calculator selections between a load and the
 * next save. Tag names are shared by writer and reader, so a change on one side must be matched on
 * the other.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;



namespace TruePlanningXLDomain
{
    public class Preferences
    {

        /// <summary>
        /// Non-temporal input metric selections, keyed by their display order. SortedDictionary
        /// means every enumeration, including the XML export, runs in ascending order.
        /// </summary>
        public SortedDictionary<int, InputMetricSelection> selectedImpMet;
        /// <summary>
        /// Earlier input metric selections. They are saved under their own PastInputMetric tag so
        /// the loader can keep them apart from the current ones.
        /// </summary>
        public SortedDictionary<int, InputMetricSelection> pastImpMet;
        /// <summary>
        /// Temporal input selections, keyed by order. They are rebuilt wholesale by
        /// UpdateSelectedTemporalInputs and by LoadFromXml.
        /// </summary>
        public SortedDictionary<int, InputMetricSelection> selTemporalInputs;
        /// <summary>
        /// Calculator selections, keyed by order. UpdateSelectedCalculators replaces this whole map
        /// with the caller's reference.
        /// </summary>
        public SortedDictionary<int, CalculatorSelection> selCalculators;

        /// <summary>
        /// Starts with empty, non-null selection maps so the query methods can enumerate them
        /// before any load.
        /// </summary>
        public Preferences()
        {
            selectedImpMet = new SortedDictionary<int, InputMetricSelection>();
            pastImpMet = new SortedDictionary<int, InputMetricSelection>();
            selTemporalInputs = new SortedDictionary<int, InputMetricSelection>();
            selCalculators = new SortedDictionary<int, CalculatorSelection>();

            //Defaults
            IncludeAllInputs = false;
            // GenNameRangesOnOpen is not set here and keeps the C# default of false. The
            // CalibrationCO_* strings likewise stay null until assigned or loaded.
            PreserveFormulas = false;
            FormatEvroRix = false;
            OnlyUpdateOutputsOnCalculate = false;
            OnlyUpdateOutputsOnOpen = false;
            // AutoFormatColumns and CalibrationHighlightFailures are the only flags that start as
            // true.
            AutoFormatColumns = true;
            ProjectProperties = false;
            WorksheetSets = false;
            Escalations = false;
            ScheduleData = false;
            RiskResults = false;
            PivotTableData = false;
            Attributes = false;
            Activities = false;
            Resources = false;
            Notes = false;
            SortInputsAlpha = false;
            AutoCalc = false;
            DoubleCalib = false;
            CalibrationHighlightFailures = true;
            UnitWithMetricHeader = false;
            UnitWithMetricValue = false;

            //Fields
            LastTPVersion = string.Empty;
            CalibrationInput_A = string.Empty;
            CalibrationInput_B = string.Empty;
            CalibrationMetric = string.Empty;
            // These starting values hold only until LoadFromXml meets a calibration group;
            // unparsable text there sets tolerance and max tries to 0, not back to these values.
            CalibrationTolerance = 0.01;
            CalibrationMaxTries = 100;
            CalibrationApplyCalibrations = false;

        }

        #region Constants
        /// <summary>
        /// Feature names written into each IncludeFeature Name element. They are const because
        /// SetIncludeValue uses them as switch case labels, and C# case labels must be compile-time
        /// constants.
        /// </summary>
        public const string IncAllInputsStr = "IncAllInputs";
        public const string PreserveFormulasStr = "PreserveFormulas";
        public const string FormatForEvroRixStr = "FormatForEvroRix";
        public const string OnlyUpdateOutputsOnCalculateStr = "OnlyUpdateOutputsOnCalculate";
        public const string OnlyUpdateOutputsOnOpenStr = "OnlyUpdateOutputsOnOpen";
        public const string ProjectPropertiesStr = "ProjectProperties";
        public const string WorksheetSetsStr = "WorksheetSets";
        public const string EscalationsStr = "Escalations";
        public const string ScheduleDataStr = "ScheduleData";
        public const string RiskResultsStr = "RiskResults";
        public const string PivotTableDataStr = "PivotTableData";
        public const string AttributesStr = "Attributes";
        public const string ActivitiesStr = "Activities";
        public const string ResourcesStr = "Resources";
        public const string NotesStr = "Notes";
        public const string LastTPVersionStr = "LastTPVersion";
        /// <summary>
        /// The stored name differs from the constant's identifier. Saved files carry
        /// "GenerateNamedRangesOnOpen", so renaming the string value would stop older files from
        /// restoring this flag.
        /// </summary>
        public const string GenNameRangesOnOpenStr = "GenerateNamedRangesOnOpen";
        public const string SortInputsAlphaStr = "SortInputsAlpha";
        public const string AutoCalcStr = "AutoCalc";
        public const string DoubleCalibStr = "DoubleCalib";
        public const string UnitWithMetricHeaderStr = "UnitWithMetricHeader";
        public const string UnitWithMetricValueStr = "UnitWithMetricValue";
        public const string AutoFormatColumnsStr = "AutoFormatColumns";
        public const string CalibrationHighlightFailuresStr = "CalibrationHighlightFailures";
        public const string CalibrationApplyCalibrationsStr = "CalibrationApplyCalibrations";




        //Xml tags and values
        public string Tag_IF_Name = "Name";
        /// <summary>
        /// The XML element and value names below are instance fields rather than constants. Writer
        /// and reader both read them at run time, so a change applies to both sides at once.
        /// </summary>
        public string Tag_IF_Include = "Include";

        /// <summary>
        /// Root element name. GetPreferencesAsXml looks it up again to append the selection lists.
        /// </summary>
        public string Tag_Preference = "TruePlanningExcelPreferences";
        public string Tag_IncludeFeature = "IncludeFeature";


        /// <summary>
        /// Used for both non-temporal and temporal selections. LoadFromXml then sorts them back
        /// into the right map by the Type child.
        /// </summary>
        public string Tag_SelectedInputMetric = "SelectedInputMetric";
        public string Tag_PastInputMetric = "PastInputMetric";
        public string Tag_SIM_Name = "Name";
        public string Tag_SIM_Order = "Order";
        public string Tag_SIM_Type = "Type";
        public string Tag_SIM_FullPath = "FullPath";

        /// <summary>
        /// Calculator entries share the Name/Order/Type/FullPath child layout with input metrics,
        /// but they have their own element name and are read by a separate query.
        /// </summary>
        public string Tag_SelectedCalculators = "SelectedCalculators";
        public string Tag_SC_Name = "Name";
        public string Tag_SC_Order = "Order";
        public string Tag_SC_Type = "Type";
        public string Tag_SC_FullPath = "FullPath";

        /// <summary>
        /// Booleans are written as these exact uppercase values. SetIncludeValue upper-cases what
        /// it reads before comparing, so "yes" also loads as true.
        /// </summary>
        public string Tag_Value_Yes = "YES";
        public string Tag_Value_No = "NO";


        /// <summary>
        /// Writer and reader both use this exact spelling through the field. Files saved earlier
        /// contain it, so it must stay as is for them to keep loading.
        /// </summary>
        public string Tag_CalibrationGroup = "CailbrationData";
        public string Tag_CalInputA = "Calibration_Input_A";
        public string Tag_CalInputB = "Calibration_Input_B";
        public string Tag_CalMetric = "Calibration_Metric";
        public string Tag_CalTolerance = "Calibration_Tolerance";
        public string Tag_CalMaxTries = "Calibration_MaxTries";
        public string Tag_CalCOA = "Calibration_CO_A";
        public string Tag_CalCOB = "Calibration_CO_B";
        public string Tag_CalCOMetric = "Calibration_CO_Metric";

        #endregion

        #region Properties
        /// <summary>
        /// Stored as an IncludeFeature like the flags, but its text is kept verbatim instead of
        /// being mapped to YES/NO.
        /// </summary>
        public string LastTPVersion { get; set; }

        //Import
        public bool IncludeAllInputs { get; set; }
        public bool PreserveFormulas { get; set; }
        public bool FormatEvroRix { get; set; }

        //Defaults
        public bool OnlyUpdateOutputsOnCalculate { get; set; }
        public bool OnlyUpdateOutputsOnOpen { get; set; }
        /// <summary>
        /// Saved and loaded like the other flags, but never given an explicit default in the
        /// constructor.
        /// </summary>
        public bool GenNameRangesOnOpen { get; set; }
        public bool SortInputsAlpha { get; set; }
        public bool AutoCalc { get; set; }
        public bool DoubleCalib { get; set; }
        public bool UnitWithMetricHeader { get; set; }
        public bool UnitWithMetricValue { get; set; }
        public bool AutoFormatColumns { get; set; }

        //Include Features
        public bool ProjectProperties { get; set; }
        public bool WorksheetSets { get; set; }
        public bool Escalations { get; set; }
        public bool ScheduleData { get; set; }
        public bool RiskResults { get; set; }
        public bool PivotTableData { get; set; }
        public bool Attributes { get; set; }
        public bool Activities { get; set; }
        public bool Resources { get; set; }
        public bool Notes { get; set; }


        //Calibration

        public string CalibrationCO_A { get; set; }
        /// <summary>
        /// The CO_A/CO_B/CO_Metric strings travel alongside the matching Input/Metric strings in
        /// the calibration group. When null, XElement ignores the null content and writes an empty
        /// element, which reads back as an empty string.
        /// </summary>
        public string CalibrationCO_B { get; set; }
        public string CalibrationCO_Metric { get; set; }
        public string CalibrationInput_A { get; set; }
        public string CalibrationInput_B { get; set; }
        public string CalibrationMetric { get; set; }
        /// <summary>
        /// Written with the current culture's ToString and read back with the current culture's
        /// double.TryParse.
        /// </summary>
        public double CalibrationTolerance { get; set; }
        public int CalibrationMaxTries { get; set; }
        public bool CalibrationHighlightFailures { get; set; }
        public bool CalibrationApplyCalibrations { get; set; }

        #endregion

        #region Methods

        /// <summary>
        /// Builds the full preferences document and returns it as a string, without the
        /// declaration, because XDocument.ToString omits it. Flags come first as Name/Include
        /// pairs, then the calibration group. After that come selected metrics, past metrics,
        /// temporal inputs and calculators, each in ascending key order.
        /// </summary>
        public string GetPreferencesAsXml()
        {
            // Each flag is turned into the YES/NO text that SetIncludeValue expects on load.
            string incInputs = this.IncludeAllInputs == true ? Tag_Value_Yes : Tag_Value_No;
            string presFor = this.PreserveFormulas == true ? Tag_Value_Yes : Tag_Value_No;
            string formForTF = this.FormatEvroRix == true ? Tag_Value_Yes : Tag_Value_No;
            string updateCalc = this.OnlyUpdateOutputsOnCalculate == true ? Tag_Value_Yes : Tag_Value_No;
            string onlyUpOpen = this.OnlyUpdateOutputsOnOpen == true ? Tag_Value_Yes : Tag_Value_No;
            string inclProps = this.ProjectProperties == true ? Tag_Value_Yes : Tag_Value_No;
            string wSets = this.WorksheetSets == true ? Tag_Value_Yes : Tag_Value_No;
            string escs = this.Escalations == true ? Tag_Value_Yes : Tag_Value_No;
            string sch = this.ScheduleData == true ? Tag_Value_Yes : Tag_Value_No;
            string risk = this.RiskResults == true ? Tag_Value_Yes : Tag_Value_No;
            string pivot = this.PivotTableData == true ? Tag_Value_Yes : Tag_Value_No;
            string attr = this.Attributes == true ? Tag_Value_Yes : Tag_Value_No;
            string activ = this.Activities == true ? Tag_Value_Yes : Tag_Value_No;
            string res = this.Resources == true ? Tag_Value_Yes : Tag_Value_No;
            string notes = this.Notes == true ? Tag_Value_Yes : Tag_Value_No;
            // GenNameRangesOnOpen is saved under GenNameRangesOnOpenStr, whose text is
            // "GenerateNamedRangesOnOpen".
            string genNames = this.GenNameRangesOnOpen == true ? Tag_Value_Yes : Tag_Value_No;
            string sortalph = this.SortInputsAlpha == true ? Tag_Value_Yes : Tag_Value_No;
            string autocalc = this.AutoCalc == true ? Tag_Value_Yes : Tag_Value_No;
            string dblcalib = this.DoubleCalib == true ? Tag_Value_Yes : Tag_Value_No;
            string calibHi = this.CalibrationHighlightFailures == true ? Tag_Value_Yes : Tag_Value_No;
            string calibApply = this.CalibrationApplyCalibrations == true ? Tag_Value_Yes : Tag_Value_No;
            string uomh = this.UnitWithMetricHeader == true ? Tag_Value_Yes : Tag_Value_No;
            string uomv = this.UnitWithMetricValue == true ? Tag_Value_Yes : Tag_Value_No;
            string autof = this.AutoFormatColumns == true ? Tag_Value_Yes : Tag_Value_No;

            // XDocument.ToString omits this declaration, so it only has an effect if the XDocument
            // is saved through a writer.
            XDeclaration dec = new XDeclaration("1.0", "UTF-8", "yes");
            // The string converts to an XName through the implicit operator and has no namespace,
            // so xdoc.Elements(Tag_Preference) below matches it.
            XName rootname = Tag_Preference;


            //Note any changes to the CalibrationData Ouput need to also be updated to the DeSerialize Calls below
            XElement prefs = new XElement(rootname,

                                           new XElement(Tag_IncludeFeature,
                                                        new XElement(Tag_IF_Name,
                                                                     LastTPVersionStr),
                                                        new XElement(Tag_IF_Include,
                                                                     this.LastTPVersion)),


                                           new XElement(Tag_IncludeFeature,
                                                        new XElement(Tag_IF_Name,
                                                                     IncAllInputsStr),
                                                        new XElement(Tag_IF_Include,
                                                                     incInputs)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                             PreserveFormulasStr),
                                                new XElement(Tag_IF_Include,
                                                             presFor)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                             FormatForEvroRixStr),
                                                new XElement(Tag_IF_Include,
                                                             formForTF)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                             OnlyUpdateOutputsOnCalculateStr),
                                                new XElement(Tag_IF_Include,
                                                             updateCalc)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                             OnlyUpdateOutputsOnOpenStr),
                                                new XElement(Tag_IF_Include,
                                                             onlyUpOpen)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                             ProjectPropertiesStr),
                                                new XElement(Tag_IF_Include,
                                                             inclProps)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            WorksheetSetsStr),
                                                new XElement(Tag_IF_Include,
                                                            wSets)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            EscalationsStr),
                                                new XElement(Tag_IF_Include,
                                                            escs)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            ScheduleDataStr),
                                                new XElement(Tag_IF_Include,
                                                            sch)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            RiskResultsStr),
                                                new XElement(Tag_IF_Include,
                                                            risk)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            PivotTableDataStr),
                                                new XElement(Tag_IF_Include,
                                                            pivot)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            AttributesStr),
                                                new XElement(Tag_IF_Include,
                                                            attr)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            ActivitiesStr),
                                                new XElement(Tag_IF_Include,
                                                            activ)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            ResourcesStr),
                                                new XElement(Tag_IF_Include,
                                                            res)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            NotesStr),
                                                new XElement(Tag_IF_Include,
                                                            notes)),
                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            GenNameRangesOnOpenStr),
                                                new XElement(Tag_IF_Include,
                                                            genNames)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            SortInputsAlphaStr),
                                                new XElement(Tag_IF_Include,
                                                            sortalph)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            AutoCalcStr),
                                                new XElement(Tag_IF_Include,
                                                            autocalc)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            DoubleCalibStr),
                                                new XElement(Tag_IF_Include,
                                                            dblcalib)),
                                           new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            UnitWithMetricHeaderStr),
                                                new XElement(Tag_IF_Include,
                                                            uomh)),

                                           new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            UnitWithMetricValueStr),
                                                new XElement(Tag_IF_Include,
                                                            uomv)),

                                           new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            AutoFormatColumnsStr),
                                                new XElement(Tag_IF_Include,
                                                            autof)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            CalibrationHighlightFailuresStr),
                                                new XElement(Tag_IF_Include,
                                                            calibHi)),

                                            new XElement(Tag_IncludeFeature,
                                                new XElement(Tag_IF_Name,
                                                            CalibrationApplyCalibrationsStr),
                                                new XElement(Tag_IF_Include,
                                                            calibApply)),

                                           //Note any changes to the CalibrationData Ouput need to also be updated to the DeSerialize Calls below
                                            new XElement(Tag_CalibrationGroup,
                                                new XElement(Tag_CalCOA,
                                                            CalibrationCO_A),
                                                new XElement(Tag_CalInputA,
                                                            CalibrationInput_A),
                                                new XElement(Tag_CalCOB,
                                                            CalibrationCO_B),
                                                new XElement(Tag_CalInputB,
                                                             CalibrationInput_B),
                                                new XElement(Tag_CalCOMetric,
                                                             CalibrationCO_Metric),
                                                new XElement(Tag_CalMetric,
                                                            CalibrationMetric),
                                                new XElement(Tag_CalTolerance,
                                                            CalibrationTolerance.ToString()),
                                                new XElement(Tag_CalMaxTries,
                                                            CalibrationMaxTries.ToString())


                                                            ));



            // The root element has to be inside a document before it can be found again through
            // xdoc.Elements for the list appends.
            XDocument xdoc = new XDocument(dec, prefs);

            XElement xelempt = null;
            // Finds the root again by name so the selection entries can be added as its children,
            // after the calibration group.
            var root = xdoc.Elements(Tag_Preference);
            if (root.Count() == 0)
            {
                throw new Exception("bad XML formation in Preferences class while trying to export XML");
            }
            else
            {
                xelempt = root.First();
            }


            //indicators
            if (this.selectedImpMet != null)
            {
                // Each entry's dictionary key is written as Order, not the Order property of the
                // value. On load, the parsed Order becomes the key again. For example, key 3 is
                // written as <Order>3</Order> and restored as key 3.
                foreach (KeyValuePair<int, InputMetricSelection> kvp in selectedImpMet)
                {
                    // A missing Name, Type or FullPath is written as an empty element, which
                    // LoadFromXml reads as "".
                    XElement imp = new XElement(Tag_SelectedInputMetric,
                                                new XElement(Tag_SIM_Name,
                                                             kvp.Value.Name),
                                                new XElement(Tag_SIM_Order,
                                                             kvp.Key),
                                                new XElement(Tag_SIM_Type,
                                                            kvp.Value.Type),
                                                new XElement(Tag_SIM_FullPath,
                                                             kvp.Value.FullPath)
                                               );
                    xelempt.Add(imp);
                }
            }

            //past indicators
            if (this.pastImpMet != null)
            {
                // Past metrics use their own element name, so on load they go only into
                // pastImpMet.
                foreach (KeyValuePair<int, InputMetricSelection> kvp in pastImpMet)
                {
                    XElement imp = new XElement(Tag_PastInputMetric,
                                                new XElement(Tag_SIM_Name,
                                                             kvp.Value.Name),
                                                new XElement(Tag_SIM_Order,
                                                             kvp.Key),
                                                new XElement(Tag_SIM_Type,
                                                            kvp.Value.Type),
                                                new XElement(Tag_SIM_FullPath,
                                                             kvp.Value.FullPath)
                                               );
                    xelempt.Add(imp);
                }
            }

            //temporals
            if (this.selTemporalInputs != null)
            {
                // Temporal inputs reuse Tag_SelectedInputMetric. On load, a Type of "Temporal",
                // which UpdateSelectedTemporalInputs always sets, sends them back to
                // selTemporalInputs. Their order keys may overlap with selectedImpMet keys without
                // clashing, because the two go to separate maps.
                foreach (KeyValuePair<int, InputMetricSelection> kvp in this.selTemporalInputs)
                {
                    XElement imp = new XElement(Tag_SelectedInputMetric,
                                                new XElement(Tag_SIM_Name,
                                                             kvp.Value.Name),
                                                new XElement(Tag_SIM_Order,
                                                             kvp.Key),
                                                new XElement(Tag_SIM_Type,
                                                             kvp.Value.Type),
                                                new XElement(Tag_SIM_FullPath,
                                                             kvp.Value.FullPath)
                                               );
                    xelempt.Add(imp);
                }
            }

            //calculators
            if (this.selCalculators != null)
            {
                // Calculators are written in key order with the same four children as metrics, but
                // under the SelectedCalculators element.
                foreach (KeyValuePair<int, CalculatorSelection> kvp in this.selCalculators)
                {

                    XElement imp = new XElement(Tag_SelectedCalculators,
                                                new XElement(Tag_SC_Name,
                                                             kvp.Value.Name),
                                                new XElement(Tag_SC_Order,
                                                             kvp.Key),
                                                new XElement(Tag_SC_Type,
                                                             kvp.Value.Type),
                                                new XElement(Tag_SC_FullPath,
                                                             kvp.Value.FullPath)
                                               );
                    xelempt.Add(imp);
                }
            }
            // The string has no XML declaration and is the form LoadFromXml expects.
            return xdoc.ToString();

        }

        /// <summary>
        /// Fills this instance from XML in the layout GetPreferencesAsXml writes. Flags missing
        /// from the XML keep their current values. The three input maps and the calculator map are
        /// always replaced, even when the XML has no entries for them. XDocument.Parse throws on
        /// malformed text, and a missing child element inside a matched entry causes a
        /// NullReferenceException when its Value is read.
        /// </summary>
        public void LoadFromXml(string xml)
        {
            // Parse failures throw before any property is changed.
            XDocument xdoc = XDocument.Parse(xml);

            // Descendants finds IncludeFeature at any depth, not only directly under the root. The
            // query is lazy and runs during the foreach below.
            var settings = from item in xdoc.Descendants(Tag_IncludeFeature)
                           select new
                           {
                               Name = item.Element(Tag_IF_Name),
                               Value = item.Element(Tag_IF_Include)

                           };
            // Each entry must have both Name and Include children, or reading .Value on the null
            // element throws. Entries are applied in document order, so if a name appears twice
            // the later one wins.
            foreach (var setting in settings)
            {
                string name = setting.Name.Value;
                string incl = setting.Value.Value;

                // Unknown names fall through the switch in SetIncludeValue and are ignored.
                this.SetIncludeValue(name, incl);
            }

            // If there is no calibration group, the calibration properties keep their current
            // values. If there are several, each one overwrites the last, so the final group wins.
            var calib = from item in xdoc.Descendants(Tag_CalibrationGroup)
                        select new
                            {
                                iA = item.Element(Tag_CalInputA),
                                iB = item.Element(Tag_CalInputB),
                                m = item.Element(Tag_CalMetric),
                                t = item.Element(Tag_CalTolerance),
                                mt = item.Element(Tag_CalMaxTries),
                                iACO = item.Element(Tag_CalCOA),
                                iBCO = item.Element(Tag_CalCOB),
                                iMCO = item.Element(Tag_CalCOMetric)
                            };
            // All eight child elements must be present. The CO_* elements are also required here,
            // so a group without them throws on .Value.
            foreach (var itm in calib)
            {
                this.CalibrationCO_A = itm.iACO.Value;
                this.CalibrationCO_B = itm.iBCO.Value;
                this.CalibrationCO_Metric = itm.iMCO.Value;
                this.CalibrationInput_A = itm.iA.Value;
                this.CalibrationInput_B = itm.iB.Value;
                this.CalibrationMetric = itm.m.Value;
                // Tolerance uses the current culture, which matches how it was written. Text that
                // does not parse becomes 0, not the 0.01 constructor default.
                double tol = 0;
                if (!double.TryParse(itm.t.Value, out tol))
                {
                    tol = 0;
                }
                this.CalibrationTolerance = tol;
                int maxtries = 0;
                // Max tries that do not parse become 0, not the constructor default of 100.
                if (!int.TryParse(itm.mt.Value, out maxtries))
                {
                    maxtries = 0;
                }
                this.CalibrationMaxTries = maxtries;
            }

            // The query is lazy and runs during the foreach below. Temporal and non-temporal
            // entries share this element and are split there by Type.
            var indicators = from item in xdoc.Descendants(Tag_SelectedInputMetric)
                             select new
                             {
                                 iName = item.Element(Tag_SIM_Name),
                                 iOrder = item.Element(Tag_SIM_Order),
                                 iType = item.Element(Tag_SIM_Type),
                                 iFPath = item.Element(Tag_SIM_FullPath)
                             };

            var past_indicators = from item in xdoc.Descendants(Tag_PastInputMetric)
                                  select new
                                  {
                                      iName = item.Element(Tag_SIM_Name),
                                      iOrder = item.Element(Tag_SIM_Order),
                                      iType = item.Element(Tag_SIM_Type),
                                      iFPath = item.Element(Tag_SIM_FullPath)
                                  };
            // The maps are rebuilt from scratch so entries from an earlier load or update do not
            // survive. Calculators are reset further down.
            this.selectedImpMet = new SortedDictionary<int, InputMetricSelection>();
            this.pastImpMet = new SortedDictionary<int, InputMetricSelection>();
            this.selTemporalInputs = new SortedDictionary<int, InputMetricSelection>();
            // Only entries whose Order parses as an int are kept; any others are skipped silently.
            foreach (var indi in indicators)
            {
                int ord = 0;
                if (int.TryParse(indi.iOrder.Value, out ord))
                {
                    string name = indi.iName.Value;
                    string typ = indi.iType.Value;
                    string fpath = indi.iFPath.Value;

                    // The comparison is exact and case-sensitive. Only "Temporal" goes to the
                    // temporal map, and "temporal" would land in selectedImpMet.
                    if (typ == "Temporal")
                    {
                        // If two entries share an order, the first one in document order is kept
                        // and later ones are dropped.
                        if (!this.selTemporalInputs.ContainsKey(ord))
                        {
                            InputMetricSelection ims = new InputMetricSelection() { Name = name, Type = typ, Order = ord, FullPath = fpath };
                            this.selTemporalInputs.Add(ord, ims);
                        }
                    }
                    else
                    {
                        // The same first-wins rule applies to non-temporal metrics. For example,
                        // two entries with Order 2 keep only the first.
                        if (!this.selectedImpMet.ContainsKey(ord))
                        {
                            InputMetricSelection ims = new InputMetricSelection() { Name = name, Type = typ, Order = ord, FullPath = fpath };
                            this.selectedImpMet.Add(ord, ims);
                        }
                    }
                }
            }

            // Past entries are not split by Type; all of them go into pastImpMet with the same
            // parse and first-wins rules.
            foreach (var indipast in past_indicators)
            {
                int ord = 0;
                if (int.TryParse(indipast.iOrder.Value, out ord))
                {
                    string name = indipast.iName.Value;
                    string typ = indipast.iType.Value;
                    string fpath = indipast.iFPath.Value;

                    // Keeps the first past entry for each order and ignores later duplicates.
                    if (!this.pastImpMet.ContainsKey(ord))
                    {
                        InputMetricSelection ims = new InputMetricSelection() { Name = name, Type = typ, Order = ord, FullPath = fpath };
                        this.pastImpMet.Add(ord, ims);
                    }
                }
            }


            // Calculator entries are read from their own element name. Their Name, Order, Type and
            // FullPath children must all exist.
            var calculators = from item in xdoc.Descendants(Tag_SelectedCalculators)
                              select new
                              {
                                  iName = item.Element(Tag_SC_Name),
                                  iOrder = item.Element(Tag_SC_Order),
                                  iType = item.Element(Tag_SC_Type),
                                  iFPath = item.Element(Tag_SC_FullPath)
                              };
            // Replaced even when the XML has no calculator entries, which leaves an empty map.
            this.selCalculators = new SortedDictionary<int, CalculatorSelection>();
            foreach (var item in calculators)
            {
                int ord;
                // The parse result is not checked, so an Order that does not parse gives ord = 0
                // and the entry is still added with key 0.
                int.TryParse(item.iOrder.Value, out ord);
                string name = item.iName.Value;
                string typ = item.iType.Value;
                string fpath = item.iFPath.Value;

                CalculatorSelection cs = new CalculatorSelection() { Name = name, Type = typ, Order = ord, FullPath = fpath };
                // Add throws ArgumentException if a key is already present, unlike the ContainsKey
                // guards used for input metrics.
                this.selCalculators.Add(ord, cs);
            }

        }

        /// <summary>
        /// Returns true when either the temporal map or the non-temporal selected map holds at
        /// least one entry. Past metrics and calculators are not considered. Null maps count as
        /// empty.
        /// </summary>
        public bool AnyInputMetricsSeledted()
        {
            bool res = false;
            // The null checks let this run even if a map was never set; the constructor and
            // LoadFromXml both always set them.
            if (this.selTemporalInputs != null)
            {
                if (this.selTemporalInputs.Count() > 0)
                {
                    res = true;
                }
            }
            if (this.selectedImpMet != null)
            {
                if (this.selectedImpMet.Count() > 0)
                {
                    res = true;
                }
            }
            return res;
        }

        /// <summary>
        /// Rebuilds the temporal selection from strings shaped as three parts joined by "~!~".
        /// Every accepted entry gets Type "Temporal", so a later save and load sends it back to
        /// this map.
        /// </summary>
        public void UpdateSelectedTemporalInputs(List<string> inTemps)
        {
            // Clearing first means the result reflects only inTemps. An empty list leaves no
            // temporal selections, and AnyInputMetricsSeledted then depends only on
            // selectedImpMet.
            this.selTemporalInputs.Clear(); //remove all existing Temporal entries and rebuild them
            // The order counter goes up only for accepted strings, so keys stay 0, 1, 2 and so on
            // with no gaps.
            int i = 0;
            foreach (string tmpl in inTemps)
            {
                // "~" and "!" have no special meaning in a regex, so this splits on the literal
                // three-character separator.
                string[] tmplstripped = System.Text.RegularExpressions.Regex.Split(tmpl, "~!~");
                // Anything other than exactly three parts is skipped. For example, "a~!~b~!~c" is
                // kept as key 0 with Name "c", while "x~!~y" is skipped without using up an order
                // number.
                if (tmplstripped.Length == 3)
                {
                    InputMetricSelection ims = null;

                    // Name is the third part, while FullPath stores the whole input string.
                    // GetSelectedTemporalInputFullPaths therefore returns the same strings that
                    // were passed in.
                    ims = new InputMetricSelection() { Name = tmplstripped[2], Order = i, Type = "Temporal", FullPath = tmpl };
                    this.selTemporalInputs.Add(i, ims);
                    i++;

                }
            }
        }

        /// <summary>
        /// Returns the full joined strings in ascending order key. After
        /// UpdateSelectedTemporalInputs, that is the order in which the accepted strings were
        /// given.
        /// </summary>
        public List<string> GetSelectedTemporalInputFullPaths()
        {
            List<string> result = new List<string>();
            // SortedDictionary enumerates by ascending key, which fixes the output order.
            foreach (KeyValuePair<int, InputMetricSelection> kvp in this.selTemporalInputs)
            {
                result.Add(kvp.Value.FullPath);
            }
            return result;
        }

        /// <summary>
        /// Stores the caller's dictionary reference itself, so later changes the caller makes to
        /// that map show up here and in the next export.
        /// </summary>
        public void UpdateSelectedCalculators(SortedDictionary<int, CalculatorSelection> data)
        {
            // A null argument is stored as is. GetPreferencesAsXml checks for null and skips
            // calculators in that case.
            this.selCalculators = data;
        }

        /// <summary>
        /// Returns calculator FullPath values in ascending order key, matching the order in which
        /// they are written to XML.
        /// </summary>
        public List<string> GetSelectedCalculatorFullPaths()
        {
            List<string> result = new List<string>();
            foreach (KeyValuePair<int, CalculatorSelection> kvp in this.selCalculators)
            {
                result.Add(kvp.Value.FullPath);
            }
            return result;
        }

        /// <summary>
        /// Maps a saved feature name to its property. Names are matched exactly and
        /// case-sensitively against the constants, and unmatched names change nothing.
        /// </summary>
        private void SetIncludeValue(string name, string val)
        {
            // Each boolean case upper-cases the value and compares it to "YES", so "Yes" becomes
            // true while "Y", "TRUE" or "" become false.
            switch (name)
            {
                case LastTPVersionStr:
                    // The version text is stored without conversion, and an empty Include element
                    // gives an empty string.
                    LastTPVersion = val;
                    break;
                case IncAllInputsStr:
                    IncludeAllInputs = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case PreserveFormulasStr:
                    PreserveFormulas = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case FormatForEvroRixStr:
                    FormatEvroRix = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case OnlyUpdateOutputsOnCalculateStr:
                    OnlyUpdateOutputsOnCalculate = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case OnlyUpdateOutputsOnOpenStr:
                    OnlyUpdateOutputsOnOpen = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case ProjectPropertiesStr:
                    ProjectProperties = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case WorksheetSetsStr:
                    WorksheetSets = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case EscalationsStr:
                    Escalations = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case ScheduleDataStr:
                    ScheduleData = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case RiskResultsStr:
                    RiskResults = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case PivotTableDataStr:
                    PivotTableData = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case AttributesStr:
                    Attributes = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case ActivitiesStr:
                    Activities = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case ResourcesStr:
                    Resources = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case NotesStr:
                    Notes = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case GenNameRangesOnOpenStr:
                    GenNameRangesOnOpen = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case SortInputsAlphaStr:
                    SortInputsAlpha = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case AutoCalcStr:
                    AutoCalc = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case DoubleCalibStr:
                    DoubleCalib = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case UnitWithMetricHeaderStr:
                    UnitWithMetricHeader = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case UnitWithMetricValueStr:
                    UnitWithMetricValue = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case AutoFormatColumnsStr:
                    AutoFormatColumns = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case CalibrationHighlightFailuresStr:
                    CalibrationHighlightFailures = (val.ToUpper() == Tag_Value_Yes);
                    break;
                case CalibrationApplyCalibrationsStr:
                    CalibrationApplyCalibrations = (val.ToUpper() == Tag_Value_Yes);
                    break;
            }

        }
        #endregion
    }
}
