/*
 * Static helpers that turn common value types into strings and return fixed key names and a
 * delimiter string. Numeric and date conversions follow the current culture.
 */
using System;
using System.Linq;
using System.Text;

namespace EMViewerLib.Domain
{
    public static class Utility
    {
        //Utility to help convert any value into a string
        public static string GetStr(double val)
        {
            return val.ToString();
        }

        /// <summary>
        /// Joins the elements with ';' between them, so {1, "a"} gives "1;a" and an empty array
        /// gives an empty string. A null element throws when ToString is called on it.
        /// </summary>
        public static string GetStr(object[] val)
        {
            StringBuilder strBuild = new StringBuilder();

            foreach (object obj in val)
            {
                if (strBuild.Length > 0) strBuild.Append(";");
                strBuild.Append(obj.ToString());
            }

            return strBuild.ToString();
        }

        public static string GetStr(string val)
        {
            return val;
        }

        public static string GetStr(int val)
        {
            return val.ToString();
        }

        public static string GetStr(decimal val)
        {
            return val.ToString();
        }

        /// <summary>
        /// Database nulls become an empty string.
        /// </summary>
        public static string GetStr(DBNull val)
        {
            return string.Empty;
        }

        public static string GetStr(DateTime val)
        {
            return val.ToShortDateString();
        }

        /// <summary>
        /// Produces lower-case text, unlike bool.ToString, which gives True or False.
        /// </summary>
        public static string GetStr(bool val)
        {
            if (val) return "true";
            else return "false";
        }

        public static string GetCurrencySymbolStr()
        {
            return "Currency Symbol";
        }

        public static string GetShowZeroActsStr()
        {
            return "ShowZeroActs";
        }

        public static string GetSuspendGridUpdateStr()
        {
            return "SuspendGridUpdate";
        }

        public static string GetDelimiter()
        {
            return "~!~";
        }
    }
}
