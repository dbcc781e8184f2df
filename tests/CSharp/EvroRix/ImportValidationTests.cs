using System.Collections.Generic;
using System.Runtime.Serialization;
using EvroRix;
using Xunit;
using static Program.Tests.TrueConverter.ConverterJobs;

namespace Program.Tests.EvroRix
{
    /// <summary>
    /// The import's Id column. The validation form reaches ApplicationSpace, which Mono can't
    /// load, so the test calls the form's steps that come before it.
    /// </summary>
    public class ImportValidationTests
    {
        [Fact]
        public void IdColumnIsFoundBesideAWidthColumnAndMappedAgainOnTheNextImport()
        {
            ImportValidationForm form = (ImportValidationForm)FormatterServices.GetUninitializedObject(typeof(ImportValidationForm));
            Dictionary<string, int> idToRow = new Dictionary<string, int>();
            Set(form, "m_IdToRowIndexDict", idToRow);

            // A file without an Id column gets one.
            SpreadsheetGear.IWorksheet withoutIds = Sheet("Name", "Width(Length;m;Input)");
            Call(form, "CreateIdColumnIfNeeded", withoutIds.Cells.CurrentRegion);
            Assert.Equal("Id", withoutIds.Cells["A1"].Text);

            // A file with its Ids after the width, imported twice by the same form.
            SpreadsheetGear.IWorksheet withIds = Sheet("Name", "Width(Length;m;Input)", "Id");
            withIds.Cells["C2"].Value = "a1";
            withIds.Cells["C3"].Value = "a2";
            Set(form, "m_costObjectsWS", withIds);
            Call(form, "CreateIdColumnIfNeeded", withIds.Cells.CurrentRegion);
            Call(form, "BuildIdToRowIndexDict");
            Call(form, "BuildIdToRowIndexDict");

            Assert.Equal("Id", withIds.Cells["C1"].Text);
            Assert.Equal(new Dictionary<string, int> { { "a1", 1 }, { "a2", 2 } }, idToRow);
        }

        private static SpreadsheetGear.IWorksheet Sheet(params string[] headers)
        {
            SpreadsheetGear.IWorksheet sheet = SpreadsheetGear.Factory.GetWorkbook().Worksheets["Sheet1"];
            for (int i = 0; i < headers.Length; i++)
            {
                sheet.Cells[0, i].Value = headers[i];
            }
            sheet.Cells["A2"].Value = "Frame";
            sheet.Cells["B2"].Value = 2.5;
            sheet.Cells["A3"].Value = "Wheel";
            sheet.Cells["B3"].Value = 2.5;
            return sheet;
        }
    }
}
