using System;
using System.Collections.Generic;
using System.Linq;


namespace EMViewerViewModel.ViewModel
{
    /// <summary>
    /// Formatting state for the data grid: the cell last right-clicked, a bold flag, and a colour
    /// per sheet name.
    /// </summary>
    public class DataFormatViewModel
    {

        // grid location of the element that was clicked after a right-click action on the data grid
        public int rowId { get; set; } // row of clicked element
        public int colId { get; set; } // column of clicked element

        public bool bold { get; set; }

        public const string LaborPercentStr = "Percent_Labor";
        public const string NonLaborPercentStr = "Percent_Non_Labor";
        public const string LaborCostStr = "Cost_Labor";
        public const string NonLaborCostStr = "Cost_NonLabor";
        public const string TotalCostStr = "Cost_Total";
        public const string HoursStr = "Hours";

        public enum CellColor
        {
            Green,      // in a sheet with data for which the value is considered a "good" or a "bad" value depending on the design, the value should be considered "good"
            Red,
            Yellow,     // in a sheet with data for which the value is considered a "good" or a "bad" value depending on the design, the value should be considered "bad"
            Neutral
        }



        /// <summary>
        /// Keyed by sheet name. The six constants are seeded, but SetColorForSheet can add any
        /// other name.
        /// </summary>
        private SortedDictionary<string, CellColor> cellColorList;


        // constructor
        public DataFormatViewModel() 
        {
            // A value of -1 in either coordinate means no cell has been picked; Clear restores
            // this.
            rowId = -1;
            colId = -1;
            bold = false;

            // any standalone value is colored "neutral" unless Setter function sets the appropriate value
            cellColorList = new SortedDictionary<string, CellColor>();
            cellColorList[LaborPercentStr] = CellColor.Neutral;
            cellColorList[NonLaborPercentStr] = CellColor.Neutral;
            cellColorList[LaborCostStr] = CellColor.Neutral;
            cellColorList[NonLaborCostStr] = CellColor.Neutral;
            cellColorList[TotalCostStr] = CellColor.Neutral;
            cellColorList[HoursStr] = CellColor.Neutral;
        }

        /// <summary>
        /// Resets only the six seeded sheets, so names added through SetColorForSheet keep their
        /// colour.
        /// </summary>
        public void Clear()
        {
            rowId = -1;
            colId = -1;
            cellColorList[DataFormatViewModel.LaborPercentStr] = DataFormatViewModel.CellColor.Neutral;
            cellColorList[DataFormatViewModel.NonLaborPercentStr] = DataFormatViewModel.CellColor.Neutral;
            cellColorList[DataFormatViewModel.LaborCostStr] = DataFormatViewModel.CellColor.Neutral;
            cellColorList[DataFormatViewModel.NonLaborCostStr] = DataFormatViewModel.CellColor.Neutral;
            cellColorList[DataFormatViewModel.TotalCostStr] = DataFormatViewModel.CellColor.Neutral;
            cellColorList[DataFormatViewModel.HoursStr] = DataFormatViewModel.CellColor.Neutral;
            bold = false;
        }

        /// <summary>
        /// An unknown sheet name gets Neutral and is not added to the list.
        /// </summary>
        public CellColor GetColorForSheet(string sheetName)
        {
            if (cellColorList.Keys.Contains(sheetName))
            {
                return cellColorList[sheetName];
            }
            else
            {
                return CellColor.Neutral;
            }
        }

        /// <summary>
        /// Overwrites an existing entry or adds a new one. A null name throws, as SortedDictionary
        /// rejects null keys.
        /// </summary>
        public void SetColorForSheet(string sheetName, CellColor color)
        {
            cellColorList[sheetName] = color;
        }

    }
}
