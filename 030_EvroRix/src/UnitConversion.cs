/*
 * Describes a value for unit conversion and validation: its value type, unit, country, economic
 * base year and kind, plus calibration names and a validation error. The engine takes two of
 * these, reads the source, and writes only the destination's Value. Setting ErrorCode rebuilds
 * ErrorMessage from the fields as they are at that moment. So SupportedUnitList,
 * ValueTypeShortName, Unit and Value should be set before ErrorCode, and ErrorMessage after it if
 * custom text is wanted.
 */
using System;
using System.Collections.Generic;

namespace EvroRix
{
    /// <summary>
    /// A flag and two column names, with an in-place reset and a copy method.
    /// </summary>
    public class CalibratedColumnInfo
    {
        private bool m_calibrated = false;
        private string m_inputName = "";
        private string m_outputName = "";
        public bool Calibrated
        {
            get
            {
                return m_calibrated;
            }

            set
            {
                m_calibrated = value;
            }
        }

        public string InputName
        {
            get
            {
                return m_inputName;
            }

            set
            {
                m_inputName = value;
            }
        }

        public string OutputName
        {
            get
            {
                return m_outputName;
            }

            set
            {
                m_outputName = value;
            }
        }

        /// <summary>
        /// Resets in place, so every holder of this object sees the defaults.
        /// </summary>
        public void SetDefaultValues()
        {
            m_calibrated=false;
            m_inputName="";
            m_outputName="";
        }

        /// <summary>
        /// Copies field by field into a new object. The strings are immutable, so the copy is
        /// independent.
        /// </summary>
        public CalibratedColumnInfo Copy()
        {
            CalibratedColumnInfo copy = new CalibratedColumnInfo();
            copy.m_calibrated = m_calibrated;
            copy.m_inputName = m_inputName;
            copy.m_outputName = m_outputName;

            return copy;
        }
    }

    public class UnitConversion
    {
        private string m_valueTypeShortName = "";
        private Object m_value = null;
        private string m_unit = "";
        /// <summary>
        /// MinValue marks a base year that has not been set. The engine replaces it on a currency
        /// source and throws on a currency destination.
        /// </summary>
        private DateTime m_economicBaseYear = DateTime.MinValue;
        private string m_countryCode = "";
        /// <summary>
        /// Kept as a string and separate from CountryCode. The engine reads only CountryCode.
        /// </summary>
        private string m_countryId = "";
        private CalibratedColumnInfo m_calibratedColumnInfo = new CalibratedColumnInfo();
        private List<string> m_supportedUnitList = new List<string>();
        private GlobalDefinitions.Kind m_kind = GlobalDefinitions.Kind.Attribute;
        private GlobalDefinitions.DataTypeValidationErrorCode m_errorCode = GlobalDefinitions.DataTypeValidationErrorCode.Undefined;
        private string m_errorMessage = "";

        public UnitConversion()
        {
            SetDefaultValues();
        }

        public void SetDefaultValues()
        {
            m_valueTypeShortName = "";
            m_value = null;
            m_unit = "";
            m_economicBaseYear = DateTime.MinValue;
            m_countryCode = "";
            m_countryId = "";
            // Resets the existing info object rather than replacing it. If CalibColumnInfo was
            // assigned an object that is also held elsewhere, that object is reset too.
            m_calibratedColumnInfo.SetDefaultValues();

            // A new list is created rather than the old one cleared, so a list handed out earlier
            // keeps its contents.
            m_supportedUnitList = new List<string>();
            m_kind = GlobalDefinitions.Kind.Attribute;
            m_errorCode = GlobalDefinitions.DataTypeValidationErrorCode.Undefined;
            m_errorMessage = "";
        }

        /// <summary>
        /// The new list is filled with the same unit strings, and the calibration info is
        /// deep-copied. Value is copied as a reference, so a reference-type Value is shared between
        /// the two objects.
        /// </summary>
        public UnitConversion Copy()
        {
            UnitConversion ret = new UnitConversion();
            ret.ValueTypeShortName = m_valueTypeShortName;
            ret.Value = m_value;
            ret.Unit = m_unit;
            ret.EconomicBaseYear = m_economicBaseYear;
            ret.CountryCode = m_countryCode;
            ret.CountryId = m_countryId;
            ret.SupportedUnitList.AddRange(m_supportedUnitList);
            ret.Kind = m_kind;
            ret.CalibColumnInfo = m_calibratedColumnInfo.Copy();
            // Setting ErrorCode regenerates the message. The next line then restores the original
            // text, so a custom ErrorMessage survives the copy.
            ret.ErrorCode = m_errorCode;
            ret.ErrorMessage = m_errorMessage;
            return ret;
        }

        /// <summary>
        /// Returns true when the source descriptions differ in value type, unit, country code or
        /// id, base year or kind; it returns false when they all match or when unc is null. Value,
        /// supported units, calibration and error fields are not compared.
        /// </summary>
        public bool CompareSourceInfo(UnitConversion unc)
        {
            if (unc == null)
            {
                return false;
            }

            if (m_valueTypeShortName != unc.ValueTypeShortName || m_unit != unc.Unit || m_countryCode != unc.CountryCode ||
                m_countryId != unc.CountryId || m_economicBaseYear != unc.EconomicBaseYear || m_kind != unc.Kind)
            {
                return true;
            }
            return false;
        }
        public string ValueTypeShortName
        {
            get
            {
                return m_valueTypeShortName;
            }

            set
            {
                m_valueTypeShortName = value;
            }
        }

        public object Value
        {
            get
            {
                return m_value;
            }

            set
            {
                m_value = value;
            }
        }

        public string Unit
        {
            get
            {
                return m_unit;
            }

            set
            {
                m_unit = value;
            }
        }

        public DateTime EconomicBaseYear
        {
            get
            {
                return m_economicBaseYear;
            }

            set
            {
                m_economicBaseYear = value;
            }
        }

        public string CountryCode
        {
            get
            {
                return m_countryCode;
            }

            set
            {
                m_countryCode = value;
            }
        }

        public string CountryId
        {
            get
            {
                return m_countryId;
            }

            set
            {
                m_countryId = value;
            }
        }

        public List<string> SupportedUnitList
        {
            get
            {
                return m_supportedUnitList;
            }

            // Stores the caller's list itself, so later changes to it show in generated messages.
            set
            {
                m_supportedUnitList = value;
            }
        }

        public GlobalDefinitions.Kind Kind
        {
            get
            {
                return m_kind;
            }

            set
            {
                m_kind = value;
            }
        }

        public CalibratedColumnInfo CalibColumnInfo
        {
            get
            {
                return m_calibratedColumnInfo;
            }

            // Stores the reference without copying it.
            set
            {
                m_calibratedColumnInfo = value;
            }
        }
        public GlobalDefinitions.DataTypeValidationErrorCode ErrorCode
        {
            get
            {
                return m_errorCode;
            }

            // Each set overwrites ErrorMessage, even if the code is unchanged.
            set
            {
                m_errorCode = value;
                GenerateErrorMessage();
            }
        }

        public string ErrorMessage
        {
            get
            {
                return m_errorMessage;
            }

            set
            {
                m_errorMessage = value;
            }
        }

        private void GenerateErrorMessage()
        {
            // Built on every call. An empty list yields the prefix followed by nothing.
            string supportedUnits = "The supported units are: " + String.Join(",", m_supportedUnitList.ToArray());
            switch (m_errorCode)
            {
                case GlobalDefinitions.DataTypeValidationErrorCode.ObjectIsNull:
                    m_errorMessage = "DataUnitConversion Table or UnitConversion Object is null";
                    break;
                case GlobalDefinitions.DataTypeValidationErrorCode.NewPropertyMissingValueType:
                    m_errorMessage = "Missing value type definition or not included in brackets.";
                    break;
                case GlobalDefinitions.DataTypeValidationErrorCode.ExistingPropertyMissingValueType:
                    m_errorMessage = "Missing value type definition or not included in brackets.";
                    break;
                case GlobalDefinitions.DataTypeValidationErrorCode.InvalidValueType:
                    m_errorMessage = "Value Type [" + m_valueTypeShortName + "] is not supported!";
                    break;
                case GlobalDefinitions.DataTypeValidationErrorCode.MissingRequiredEBYColumn:
                    m_errorMessage = "Economic Base Year(EBY) value is required for value type [" + m_valueTypeShortName + "]";
                    break;
                case GlobalDefinitions.DataTypeValidationErrorCode.MissingUnit:
                    m_errorMessage = "Data unit is empty! " + supportedUnits;
                    break;
                case GlobalDefinitions.DataTypeValidationErrorCode.UnitNotSupport:
                    m_errorMessage = "Data unit '" + m_unit + "' is not supported!";
                    break;
                case GlobalDefinitions.DataTypeValidationErrorCode.UnitNeedConversion:
                    m_errorMessage = "Multiple units are used in this column or different unit already used in the project.";
                    break;
                case GlobalDefinitions.DataTypeValidationErrorCode.InvalidKind:
                    m_errorMessage = "Invalid kind definition.";
                    break;
                case GlobalDefinitions.DataTypeValidationErrorCode.InvalidCountry:
                    m_errorMessage = "Invalid country definition.";
                    break;
                case GlobalDefinitions.DataTypeValidationErrorCode.InvalidEBY:
                    m_errorMessage = "Invalid economic base year.";
                    break;
                case GlobalDefinitions.DataTypeValidationErrorCode.FixColumnHeaderFirst:
                    m_errorMessage = "Please fix the type definition in its column header first.";
                    break;
                // Calls ToString on Value, so this code needs a non-null Value at the time it is
                // set.
                case GlobalDefinitions.DataTypeValidationErrorCode.ValueNotMatchTypeDefinition:
                    m_errorMessage = "'" + m_value.ToString() + "' doesn't match its type definition '" + m_valueTypeShortName + "' in its column header.";
                    break;
                // Undefined and any unlisted code clear the message.
                case GlobalDefinitions.DataTypeValidationErrorCode.Undefined:
                    m_errorMessage = "";
                    break;
                default:
                    m_errorMessage = "";
                    break;
            }
        }
    }
}
