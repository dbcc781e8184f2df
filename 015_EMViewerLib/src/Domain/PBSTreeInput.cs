/*
 * Plain property bag with no behaviour, holding one named input's names, id, unit, text value,
 * three type flags and a free-text note.
 */
using System;

namespace EMViewerLib.Domain
{
    public class PBSTreeInput
    {
        public string Name { get; set; }
        public string DefinitionName { get; set; }
        public string InternalName { get; set; }
        public Guid Id { get; set; }
        public string Unit { get; set; }
        public string Value { get; set; }

        public bool IsCurrencyType { get; set; }
        public bool IsHoursType { get; set; }
        public bool IsLifeCycle { get; set; }
        public string Note { get; set; }
    }
}
