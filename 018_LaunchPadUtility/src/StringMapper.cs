/*
 * Looks up English texts for keys in a fixed static table. The static factory hands out one shared
 * mapper instance, and callers ask it for keys; a key missing from the table gives null.
 */
using System.Collections.Generic;

namespace LaunchPadUtility
{
    /// <summary>
    /// English texts of the keys the programs ask for; an unknown key gives null.
    /// </summary>
    public class EnglishStringMapper : IStringMapper
    {
        /// <summary>
        /// The default comparer makes lookups case-sensitive, so "ctxmenu_cost" gives null.
        /// </summary>
        private static readonly Dictionary<string, string> texts = new Dictionary<string, string>
        {
            { "CtxMenu_Cost", "Cost" },
            { "CtxMenu_Labor", "Labor" },
            { "CtxMenu_HoursSymbol", "hrs" },
            { "CtxMenu_ActAssignmentHeader", "Activity Assignment" },
            { "CtxMenu_ResAssignmentHeader", "Resource Assignment" },
            { "Value_Default_ActAssignment_Percentage", "100" },
            { "Err_MissingMappingWorksheet", "The workbook has no Mapping worksheet." },
            { "Err_MissingRequiredMappingColumns", "The Mapping worksheet lacks required columns" },
            { "Err_InvalidMappingColumnName", "Column '{0}' found where '{1}' is required.{2}" },
            { "Err_CannotConvertObjectAtRowCol", "Cannot convert '{0}' to a number at row {1}, column {2}." },
        };

        public string GetValue(string key)
        {
            string text;
            // TryGetValue returns null for a missing key instead of throwing, but a null key still
            // throws ArgumentNullException.
            return texts.TryGetValue(key, out text) ? text : null;
        }
    }

    public static class StringMapperFactory
    {
        /// <summary>
        /// Created once when the class is initialized, so every call returns this same instance.
        /// </summary>
        private static IStringMapper current = new EnglishStringMapper();

        public static IStringMapper GetCurrentMapper()
        {
            return current;
        }
    }
}
