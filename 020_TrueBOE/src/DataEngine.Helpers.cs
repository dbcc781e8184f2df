using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Windows;
using SpreadsheetGear;
using CommonUtilities;
using CommonUtilities.Extensions;
using TrueBOE.Model;
using Newtonsoft.Json.Linq;
using PRICEChartLibrary;
using SpreadsheetGear.Drawing;
using System.Data.SqlClient;

namespace TrueBOE {
    public partial class DataEngine {
        //Summary: update the sensitivities dictionary
        private void UpdateCostObjectToSensitivitiesDict(string coId, Sensitivity sensitivity) {
            string findingData = string.Empty;
            // SingleOrDefault throws if more than one row has this finding content id. With no
            // match, findingData stays empty and Calculate still runs with that empty string.
            DataRow row = _reportDataSource.CERDataSet.Tables[NameDefinition.CERSelectionsFindingDataTableName].AsEnumerable().SingleOrDefault(r => r.Field<string>(NameDefinition.FindingContentID).ToString() == sensitivity.findingContentId.ToString());
            if (row != null) {
                findingData = row[NameDefinition.FindingData].ToString();
            }

            //Create sensitivity dictionary for the first time
            if (_reportDataSource.CostObjectToSensitivitiesDict.ContainsKey(coId) == false) {
                // Calculate runs only for a sensitivity that is actually stored. The first one for
                // a cost object needs no duplicate check because its list is new.
                sensitivity.Calculate(findingData, _reportConfiguration.UserConfiguration.Options, _priceChartControl);
                List<Sensitivity> sensitivities = new List<Sensitivity>();
                sensitivities.Add(sensitivity);
                _reportDataSource.CostObjectToSensitivitiesDict.Add(coId, sensitivities);
            }
            else {
                List<Sensitivity> sensitivities = _reportDataSource.CostObjectToSensitivitiesDict[coId];
                //Add new sensitivity to the list 
                if (sensitivities.FirstOrDefault(x => (x.XAxisItemShortName == sensitivity.XAxisItemShortName) && (x.YAxisItemShortName == sensitivity.YAxisItemShortName)) == null) {
                    sensitivity.Calculate(findingData, _reportConfiguration.UserConfiguration.Options, _priceChartControl);
                    sensitivities.Add(sensitivity);
                }
            }

        }



        //Summary: Determines if the token is NULL or empty
        private static bool IsJTokenNullOrEmpty(JToken token) {
            // A string of only whitespace is not treated as empty here.
            return (token == null) ||
                   (token.Type == JTokenType.Array && !token.HasValues) ||
                   (token.Type == JTokenType.Object && !token.HasValues) ||
                   (token.Type == JTokenType.String && token.ToString() == String.Empty) ||
                   (token.Type == JTokenType.Null);
        }

        //Summary:
        //Get a list of property names from a list of JObjects
        //Method assumes each JObject object from the list has the same properties
        //E.g. if you pass a list of JObjects that models sensitivities, the object properties are: referenceVariableShortName, referenceVariableValue etc.
        private List<string> GetPropertyNames(List<JObject> objectList, List<string> excludedProperties) {
            List<string> propertyNames = new List<string>();

            // A null or empty list gives an empty result, not null.
            if (objectList == null || objectList.Count == 0) {
                return propertyNames;
            }

            //Get the properties of the first item in the list
            //Such as "internalData" and "internalDataDelta" in a sensitivity object
            foreach (JProperty property in objectList[0].Properties()) {
                //Get all the properties if we don't need to exclude any
                if (excludedProperties == null || excludedProperties.Count == 0) {
                    propertyNames.Add(property.Name);
                    continue;
                }

                //Exclude the properties specified in the excludedProperties
                if (excludedProperties.Any(s => s.Equals(property.Name, StringComparison.OrdinalIgnoreCase)) == false) {
                    propertyNames.Add(property.Name);
                }
            }

            return propertyNames;
        }

        //Summary: get the index of the column (1 based) in the free form tables. 
        //The index here refers to SSGear index. (it is 1 based)
        private int GetWorksheetColumnIndex(IWorksheet worksheet, string columnHeaderName) {
            if (worksheet == null || string.IsNullOrEmpty(columnHeaderName)) {
                return -1;
            }

            // This looks only in the first row of the used range. The match is on the whole cell
            // and ignores case.
            IRange foundRange = worksheet.UsedRange[0, 0, 0, worksheet.UsedRange.ColumnCount - 1].Find(columnHeaderName, null, FindLookIn.Values, LookAt.Whole, SearchOrder.ByColumns, SearchDirection.Next, false);
            if (foundRange == null) {
                return -1;
            }
            return foundRange.Column;
        }

        //Summary: delete the column to remove the data
        private void DeleteColumnFromWorksheet(IWorksheet worksheet, string columnHeaderName) {
            int columnIndex = GetWorksheetColumnIndex(worksheet, columnHeaderName);
            // A null worksheet or a header that is not found leaves the sheet unchanged.
            if (columnIndex != -1) {
                worksheet.UsedRange[0, columnIndex].EntireColumn.Delete();
            }
        }
        //Summary: Find the range by value in the given range.
        //If stopWhenHitBlank=true, when we hit the first blank cell we stop searching
        private IRange FindByValue(IRange range, object value, bool stopWhenHitBlank = false) {
            //Loop rows, for each row, loop the columns
            for (int rowIndex = 0; rowIndex < range.RowCount; rowIndex++) {
                for (int colIndex = 0; colIndex < range.ColumnCount; colIndex++) {
                    object rangeValue = range[rowIndex, colIndex].Value;
                    if (rangeValue == null)//When it is blank
                    {
                        if (stopWhenHitBlank) {
                            // The first blank cell ends the whole search, not just the current
                            // row.
                            return null;
                        }
                        continue;
                    }
                    // Equals needs the same runtime type as the cell value, so a number of a
                    // different type from the cell's will not match.
                    if (rangeValue.Equals(value)) {
                        return range[rowIndex, colIndex];
                    }
                }
            }
            return null;
        }

        private void HandleError(string error) {
            throw new Exception(error);
        }

        //Get the Worksheet that has the name

        private SpreadsheetGear.IWorksheet GetWorksheet(string worksheetName) {

            if (_reportDataSource.Workbook == null) {
                return null;
            }

            return _reportDataSource.Workbook.Worksheets.GetWorksheet(worksheetName);
        }
    }
}
