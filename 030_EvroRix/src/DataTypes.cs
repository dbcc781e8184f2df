/*
 * Loads every row of the DataTypes table once, when constructed, and builds lookups by value type
 * and by short name. Callers then ask it to classify a value type. The constructor calls
 * SetDefaultValues, which reads the table and hands it to SetDictionaries; that method fills the
 * five per-row maps in one pass. The query methods return false, null or "" for an unknown key.
 * The exposed dictionaries are the live maps, and indexing them with an unknown key throws
 * KeyNotFoundException, which the conversion engine relies on not happening.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;

namespace EvroRix
{
    public class DataTypes
    {
        /// <summary>
        /// Fixed map from intrinsic kind to CLR type. During the load every row's intrinsic type is
        /// looked up here, so a row whose IntrinsicType is not one of these five keys throws
        /// KeyNotFoundException and stops the load.
        /// </summary>
        private Dictionary<GlobalDefinitions.IntrinsicTypeEnum, Type> m_intrinsicTypeToDataTypeDict =
            new Dictionary<GlobalDefinitions.IntrinsicTypeEnum, Type>() 
                { 
                    { GlobalDefinitions.IntrinsicTypeEnum.Long, typeof(Int64) }, 
                    { GlobalDefinitions.IntrinsicTypeEnum.Double, typeof(double) },
                    { GlobalDefinitions.IntrinsicTypeEnum.Date, typeof(DateTime) }, 
                    { GlobalDefinitions.IntrinsicTypeEnum.String, typeof(String) },
                    { GlobalDefinitions.IntrinsicTypeEnum.GUID, typeof(Guid) }
                };

        /// <summary>
        /// Display names. Long and Double both map to "Number", so the name cannot tell them apart.
        /// It has the same five keys as the type map, so any entry that loaded also resolves here.
        /// </summary>
        private Dictionary<GlobalDefinitions.IntrinsicTypeEnum, string> m_intrinsicTypeToName = 
            new Dictionary<GlobalDefinitions.IntrinsicTypeEnum, string>()
                {   { GlobalDefinitions.IntrinsicTypeEnum.Long, "Number" },
                    { GlobalDefinitions.IntrinsicTypeEnum.Double, "Number" },      
                    { GlobalDefinitions.IntrinsicTypeEnum.Date, "Date" },      
                    { GlobalDefinitions.IntrinsicTypeEnum.String, "Text"},
                    { GlobalDefinitions.IntrinsicTypeEnum.GUID, "Guid"}
                };

        /// <summary>
        /// Lookup with the default, case-sensitive string comparer. A duplicate short name makes
        /// Add throw during the load.
        /// </summary>
        private Dictionary<string, int> m_shortNameToValueTypeDict = new Dictionary<string, int>();
        private Dictionary<int, string> m_valueTypeToShortNameDict = new Dictionary<int, string>();
        /// <summary>
        /// These two maps are derived for each value type from the row's intrinsic type, after the
        /// SelectionItem override.
        /// </summary>
        private Dictionary<int, Type> m_valueTypeToDataTypeDict = new Dictionary<int, Type>();
        private Dictionary<int, GlobalDefinitions.IntrinsicTypeEnum> m_valueTypeToIntrinsicTypeDict = new Dictionary<int, GlobalDefinitions.IntrinsicTypeEnum>();
        private Dictionary<int, DataType> m_dataTypeDict = new Dictionary<int, DataType>();

        /// <summary>
        /// Returns the field itself, not a copy. A caller that changes it changes what every lookup
        /// in this class sees.
        /// </summary>
        public Dictionary<GlobalDefinitions.IntrinsicTypeEnum, Type> IntrinsicTypeToDataTypeDict
        {
            get
            {
                return m_intrinsicTypeToDataTypeDict;
            }
        }

        public Dictionary<GlobalDefinitions.IntrinsicTypeEnum, string> IntrinsicTypeToNameDict
        {
            get
            {
                return m_intrinsicTypeToName;
            }
        }

        public Dictionary<string, int> ShortNameToValueTypeDict
        {
            get
            {
                return m_shortNameToValueTypeDict;
            }
        }

        public Dictionary<int, string> ValueTypeToShortNameDict
        {
            get
            {
                return m_valueTypeToShortNameDict;
            }
        }

        public Dictionary<int, Type> ValueTypeToDataTypeDict
        {
            get
            {
                return m_valueTypeToDataTypeDict;
            }
        }

        public Dictionary<int, GlobalDefinitions.IntrinsicTypeEnum> ValueTypeToIntrinsicTypeDict
        {
            get
            {
                return m_valueTypeToIntrinsicTypeDict;
            }
        }

        public Dictionary<int, DataType> DataTypeDict
        {
            get
            {
                return m_dataTypeDict;
            }
        }

        //constructor
        public DataTypes(Connections connections)
        {
            SetDefaultValues(connections);
        }

        private void SetDefaultValues(Connections connections)
        {
            // Only the master map is cleared here. The other four are cleared in SetDictionaries,
            // after the null-table check.
            DataTypeDict.Clear();

            DataTable dataTypeTable = new DataTable();

            string sql = "SELECT * FROM DataTypes";

            dataTypeTable = Recordset.ReadDataTable(connections.Connection, sql);
            // Setting a primary key makes the DataTable enforce unique ValueType values, so
            // duplicate rows fail here, before any map is filled.
            dataTypeTable.PrimaryKey = new DataColumn[]{dataTypeTable.Columns["ValueType"]};

            SetDictionaries(dataTypeTable);
        }

        private void SetDictionaries(DataTable dataTypeTable)
        {
            // A null table leaves the lookups as they were.
            if (dataTypeTable == null)
            {
                return;

            }

            m_shortNameToValueTypeDict.Clear();
            m_valueTypeToShortNameDict.Clear();
            m_valueTypeToDataTypeDict.Clear();
            m_valueTypeToIntrinsicTypeDict.Clear();

            foreach (DataRow row in dataTypeTable.Rows)
            {
                DataType dataType = new DataType();

                // Values pass through Convert.ToInt16, so anything outside -32768..32767 throws
                // OverflowException, and a DBNull cell throws InvalidCastException.
                dataType.ValueType = (int)Convert.ToInt16(row["ValueType"]);
                dataType.IntrinsicType = (int)Convert.ToInt16(row["IntrinsicType"]);
                dataType.IsRate = Convert.ToBoolean(row["IsRate"]);
                dataType.Numerator = (int)Convert.ToInt16(row["Numerator"]);
                // DBNull.ToString() yields "", so a null cell and an empty-text cell both give a
                // null Denominator.
                if (row["Denominator"].ToString() == "")
                {
                    dataType.Denominator = null;
                }
                else
                {
                    dataType.Denominator = (int)Convert.ToInt16(row["Denominator"]);
                }
                // Convert.ToBoolean throws on DBNull, so every flag column must be filled.
                dataType.IsCurrency = Convert.ToBoolean(row["IsCurrency"]);
                dataType.IsSelectable = Convert.ToBoolean(row["IsSelectable"]);
                dataType.NeedsConversion = Convert.ToBoolean(row["NeedsConversion"]);
                dataType.VisibleInAnalyst = Convert.ToBoolean(row["VisibleInAnalyst"]);
                dataType.VisibleInPlannerOptions = Convert.ToBoolean(row["VisibleInPlannerOptions"]);
                dataType.VisibleAttribute = Convert.ToBoolean(row["VisibleAttribute"]);
                dataType.IsCustomizable = Convert.ToBoolean(row["IsCustomizable"]);
                dataType.ShortName = row["ShortName"].ToString();

                //"SelectionItem" is a special type for merge into actual types
                if (dataType.ShortName == "SelectionItem")
                {
                    // The String override makes IsTextType true and maps the entry to
                    // typeof(String), whatever the table stores.
                    dataType.IntrinsicType = (int)GlobalDefinitions.IntrinsicTypeEnum.String;
                }

                // The three Adds run in order. A duplicate short name therefore throws after the
                // master map already holds the row, which leaves the maps out of step.
                m_dataTypeDict.Add(dataType.ValueType, dataType);
                m_shortNameToValueTypeDict.Add(dataType.ShortName, dataType.ValueType);
                m_valueTypeToShortNameDict.Add(dataType.ValueType, dataType.ShortName);

                // The cast does not check the value; the dictionary lookup on the next line is
                // what rejects an unknown kind.
                GlobalDefinitions.IntrinsicTypeEnum intrinsicType = (GlobalDefinitions.IntrinsicTypeEnum)dataType.IntrinsicType;
                Type type = m_intrinsicTypeToDataTypeDict[intrinsicType];
                m_valueTypeToDataTypeDict.Add(dataType.ValueType, type);
                m_valueTypeToIntrinsicTypeDict.Add(dataType.ValueType, intrinsicType);
            }

        }

        /// <summary>
        /// Exact, case-sensitive match against the loaded short names.
        /// </summary>
        public bool IsSupportedValueType(string valueTypeShortName)
        {
            if (m_shortNameToValueTypeDict.ContainsKey(valueTypeShortName))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Resolves the short name to its value type, then uses the int overload. An unknown name
        /// gives false.
        /// </summary>
        public bool IsCurrency(string valueTypeShortName)
        {
            if (m_shortNameToValueTypeDict.ContainsKey(valueTypeShortName))
            {
                int valueType = m_shortNameToValueTypeDict[valueTypeShortName];
                return IsCurrency(valueType);
            }
            return false;
        }
        public bool IsRate(string valueTypeShortName)
        {
            if (m_shortNameToValueTypeDict.ContainsKey(valueTypeShortName))
            {
                int valueType = m_shortNameToValueTypeDict[valueTypeShortName];
                return IsRate(valueType);
            }
            return false;
        }

        public bool IsNumericType(string valueTypeShortName)
        {
            if (m_shortNameToValueTypeDict.ContainsKey(valueTypeShortName))
            {
                int valueType = m_shortNameToValueTypeDict[valueTypeShortName];
                return IsNumericType(valueType);
            }
            return false;
        }

        /// <summary>
        /// The ContainsKey guard makes an unknown value type return false instead of throwing.
        /// </summary>
        public bool IsCurrency(int valueType)
        {
            return m_dataTypeDict.ContainsKey(valueType) && m_dataTypeDict[valueType].IsCurrency;
        }

        public bool IsRate(int valueType)
        {
            return m_dataTypeDict.ContainsKey(valueType) && m_dataTypeDict[valueType].IsRate;
        }

        /// <summary>
        /// Only Double and Long count as numeric. Date, String and GUID entries return false, and
        /// so do SelectionItem rows, which are forced to String.
        /// </summary>
        public bool IsNumericType(int valueType)
        {
            if (m_dataTypeDict.ContainsKey(valueType))
            {
                GlobalDefinitions.IntrinsicTypeEnum IntrinsicTypeEnum = (GlobalDefinitions.IntrinsicTypeEnum)m_dataTypeDict[valueType].IntrinsicType;
                if (IntrinsicTypeEnum == GlobalDefinitions.IntrinsicTypeEnum.Double || IntrinsicTypeEnum == GlobalDefinitions.IntrinsicTypeEnum.Long)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        /// <summary>
        /// SelectionItem rows return true here because the load forces them to String.
        /// </summary>
        public bool IsTextType(int valueType)
        {
            if (m_dataTypeDict.ContainsKey(valueType))
            {
                //(Int32)GlobalDefinitions.IntrinsicTypeEnum.String = 8
                if (m_dataTypeDict[valueType].IntrinsicType == (int)GlobalDefinitions.IntrinsicTypeEnum.String)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        /// <summary>
        /// Returns null for an unknown value type, so callers must check the result.
        /// </summary>
        public DataType GetDataType(int valueType)
        {
            if (m_dataTypeDict.ContainsKey(valueType) == false)
            {
                return null;
            }
            return m_dataTypeDict[valueType];
        }

        /// <summary>
        /// Two lookups, first the value type by short name, then the entry. A missing name returns
        /// null before the second lookup.
        /// </summary>
        public DataType GetDataType(string valueTypeShortName)
        {
            if (m_shortNameToValueTypeDict.ContainsKey(valueTypeShortName) == false)
            {
                return null;
            }
            return GetDataType(m_shortNameToValueTypeDict[valueTypeShortName]);
        }

        /// <summary>
        /// Runs IsNumericType on every key. The list follows the dictionary's enumeration order,
        /// which is not a sort order.
        /// </summary>
        public List<DataType> GetNumericDataTypes()
        {
            List<DataType> ret = new List<DataType>();

            foreach (KeyValuePair<int, DataType> pair in m_dataTypeDict)
            {
                if (IsNumericType(pair.Key))
                {
                    ret.Add(pair.Value);
                }
            }
            return ret;
        }

        /// <summary>
        /// Filters on VisibleAttribute alone; the other visibility flags are ignored.
        /// </summary>
        public List<DataType> GetDataTypes()
        {
            List<DataType> ret = new List<DataType>();

            foreach (KeyValuePair<int, DataType> pair in m_dataTypeDict)
            {
                if (pair.Value.VisibleAttribute)
                {
                    ret.Add(pair.Value);
                }
            }
            return ret;
        }

        /// <summary>
        /// An unknown short name gives "". Both Long and Double types give "Number".
        /// </summary>
        public string GetIntrinsicName(string valueTypeShortName)
        {

            if (m_shortNameToValueTypeDict.ContainsKey(valueTypeShortName) == false)
            {
                return "";
            }
            int valueType = m_shortNameToValueTypeDict[valueTypeShortName];
            GlobalDefinitions.IntrinsicTypeEnum intrisicType = (GlobalDefinitions.IntrinsicTypeEnum)m_dataTypeDict[valueType].IntrinsicType;
            return m_intrinsicTypeToName[intrisicType];
        }

    }
}
