/*
 * Holds one row of the DataTypes table as plain settable properties, with no checks of its own.
 * DataTypes.SetDictionaries creates one per row and keys it by ValueType. The conversion engine
 * reads the flags to choose its steps, and it reads Numerator and Denominator as value-type keys
 * of other entries.
 */
using System;

namespace EvroRix
{
    public class DataType
    {
        /// <summary>
        /// -1 means no row has been loaded yet. SetDictionaries overwrites it with the row value,
        /// read through Int16.
        /// </summary>
        private int m_valueType = -1;
        private int m_intrinsicType = -1;
        private bool m_isRate = false;
        /// <summary>
        /// Holds the ValueType of another entry. The engine uses it as a key into
        /// DataTypes.DataTypeDict for every numeric conversion, so it must name a loaded value
        /// type.
        /// </summary>
        private int m_numerator = -1;
        /// <summary>
        /// Null when the row's Denominator cell is empty. The engine casts it to int only for rate
        /// types, so a rate entry needs a value here.
        /// </summary>
        private int? m_denominator = null;
        private bool m_isCurrency = false;
        private bool m_isSelectable = false;
        /// <summary>
        /// When false on the numerator or denominator entry, the engine uses a factor of 1 for that
        /// part.
        /// </summary>
        private bool m_needsConversion = false;
        private bool m_visibleInAnalyst = false;
        private bool m_visibleInPlannerOptions = false;
        /// <summary>
        /// GetDataTypes returns only entries with this flag set.
        /// </summary>
        private bool  m_visibleAttribute = false;
        private bool m_isCustomizable = false;
        /// <summary>
        /// Key in the short-name lookup. The value "SelectionItem" makes the load force a String
        /// intrinsic type.
        /// </summary>
        private string m_shortName="";

        public int ValueType
        {
            get
            {
                return m_valueType;
            }

            set
            {
                m_valueType = value;
            }
        }

        public int IntrinsicType
        {
            get
            {
                return m_intrinsicType;
            }

            set
            {
                m_intrinsicType = value;
            }
        }

        public bool IsRate
        {
            get
            {
                return m_isRate;
            }

            set
            {
                m_isRate = value;
            }
        }

        public int Numerator
        {
            get
            {
                return m_numerator;
            }

            set
            {
                m_numerator = value;
            }
        }

        public int? Denominator
        {
            get
            {
                return m_denominator;
            }

            set
            {
                m_denominator = value;
            }
        }

        public bool IsCurrency
        {
            get
            {
                return m_isCurrency;
            }

            set
            {
                m_isCurrency = value;
            }
        }

        public bool IsSelectable
        {
            get
            {
                return m_isSelectable;
            }

            set
            {
                m_isSelectable = value;
            }
        }

        public bool NeedsConversion
        {
            get
            {
                return m_needsConversion;
            }

            set
            {
                m_needsConversion = value;
            }
        }

        public bool VisibleInAnalyst
        {
            get
            {
                return m_visibleInAnalyst;
            }

            set
            {
                m_visibleInAnalyst = value;
            }
        }

        public bool VisibleInPlannerOptions
        {
            get
            {
                return m_visibleInPlannerOptions;
            }

            set
            {
                m_visibleInPlannerOptions = value;
            }
        }

        public bool VisibleAttribute
        {
            get
            {
                return m_visibleAttribute;
            }

            set
            {
                m_visibleAttribute = value;
            }
        }

        public bool IsCustomizable
        {
            get
            {
                return m_isCustomizable;
            }

            set
            {
                m_isCustomizable = value;
            }
        }

        public string ShortName
        {
            get
            {
                return m_shortName;
            }

            set
            {
                m_shortName = value;
            }
        }
    }
}
