namespace SSDSAddIn
{
    /// <summary>
    /// The header cells of a hardware SSDS sheet (see Utils.GetTopLevelData); they become the
    /// project's properties.
    /// </summary>
    public class TopLevelData
    {
        public string Preparer { get; set; } = string.Empty;
        public string WbsNo { get; set; } = string.Empty;
        public string Phone { get; set; } = string.Empty;
        public string Subsystem { get; set; } = string.Empty;
        public string DateCell { get; set; } = string.Empty;
        public string VersionCell { get; set; } = string.Empty;
    }

    /// <summary>
    /// The header cells of a software SSDS sheet (see Utils.GetTopLevelDataSoftware); they become
    /// the note of the sheet's assembly.
    /// </summary>
    public class TopLevelDataSoftware
    {
        public string Preparer { get; set; } = string.Empty;
        public string SecurePhone { get; set; } = string.Empty;
        public string Email { get; set; } = string.Empty;
        public string Company { get; set; } = string.Empty;
        public string Date { get; set; } = string.Empty;
        public string Site { get; set; } = string.Empty;
        public string BaseLineA { get; set; } = string.Empty;
        public string BaseLineB { get; set; } = string.Empty;
        public string BaseLineADate { get; set; } = string.Empty;
        public string BaseLineBDate { get; set; } = string.Empty;
    }

    /// <summary>
    /// One rule of the mapping table: the EquipCalc calculator's operating environment, function
    /// and equipment type for a WBS number.
    /// </summary>
    public class EquipTypeParms
    {
        public string equipOpEnv;
        public string equipFunction;
        public string equipType;
    }
}
