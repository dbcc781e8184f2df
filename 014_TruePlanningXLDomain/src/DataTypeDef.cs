/*
 * Describes a value type with short and display names, an IsRate flag and a numerator and
 * denominator; the second constructor copies all six members from another instance.
 */
using System;

namespace TruePlanningXLDomain
{
    public class DataTypeDef
    {
        public string ValueType { get; set; }
        public string ShortName { get; set; }
        public int IsRate { get; set; }
        public string Numerator { get; set; }
        public string Denominator { get; set; }
        public string DisplayName { get; set; }

        public DataTypeDef()
        {
        }

        /// <summary>
        /// dtd must not be null, since every member is read from it.
        /// </summary>
        public DataTypeDef(DataTypeDef dtd)
        {
            ValueType = dtd.ValueType;
            ShortName = dtd.ShortName;
            IsRate = dtd.IsRate;
            Numerator = dtd.Numerator;
            Denominator = dtd.Denominator;
            DisplayName = dtd.DisplayName;
        }

    }
}
