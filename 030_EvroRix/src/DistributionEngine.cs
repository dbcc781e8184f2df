/*
 * Computes descriptive statistics for one column of a DataTable.
 * GenerateDistributionStatisticsTable drives the work: GetSourceMatrix copies the column without
 * blank cells into an n-by-1 matrix, GetSortedOneDimensionalArray flattens and sorts it for the
 * quartiles from GetValueByPercentage, and Accord's DescriptiveAnalysis supplies the other
 * measures. Each stage returns null on empty input and the caller stops there, so no table is
 * built from zero values.
 */
namespace EvroRix
{

    using Accord.Statistics.Analysis;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;

    public class DistributionEngine
    {
        public double[,] GetSourceMatrix(DataTable sourceDataTable, string selectedColumnName)
        {
            string[] selectedColumnArray = new List<string>() { selectedColumnName }.ToArray();

            // ToTable(false, ...) copies just the named column through the default view and keeps
            // duplicate rows, so the removals below leave the source table untouched.
            DataTable selectedDataTable = sourceDataTable.DefaultView.ToTable(false, selectedColumnArray);

            // remove empty rows
            List<DataRow> removedEmptyRowList = new List<DataRow>();

            foreach (DataRow rw in selectedDataTable.Rows)
            {
                // A DBNull cell converts to an empty string, so null cells are dropped here along
                // with empty text.
                if (rw[0].ToString().Length == 0)
                {
                    removedEmptyRowList.Add(rw);
                }
            }
            // Rows are collected first and removed in a second loop because removing from Rows
            // while enumerating it would throw.
            foreach (DataRow rw in removedEmptyRowList)
            {
                selectedDataTable.Rows.Remove(rw);
            }
            // accord important part
            if (selectedDataTable.Rows.Count == 0)
            {
                return null;
            }
            return Accord.Math.Matrix.ToMatrix(selectedDataTable);
        }

        public double[] GetSortedOneDimensionalArray(double[,] sourceMatrix)
        {
            if (sourceMatrix == null)
            {
                return null;
            }
            // Cast<double> walks the matrix row by row; with one column this is just the column's
            // values.
            var oneDimensionalList = sourceMatrix.Cast<double>().ToArray();
            Array.Sort(oneDimensionalList);
            return oneDimensionalList;
        }

        public DataTable GenerateDistributionStatisticsTable(DataTable dt, string colName)
        {
            if (dt == null || string.IsNullOrEmpty(colName))
            {
                return null;
            }
            double[,] sourceMatrix = GetSourceMatrix(dt, colName);
            if (sourceMatrix == null)
            {
                return null;
            }
            double[] oneDimensionalList = GetSortedOneDimensionalArray(sourceMatrix);
            if (oneDimensionalList == null)
            {
                return null;
            }

            // accord important part
            DescriptiveAnalysis analysis = new DescriptiveAnalysis();
            // The matrix has one column, so Measures[0] below holds the statistics for the
            // selected column.
            analysis.Learn(Accord.Math.Matrix.ToJagged(sourceMatrix, false));
            DataTable statistics = new DataTable();
            if (analysis.Measures.Count > 0)
            {
                // The labels written here are the keys GetStatisticValue looks up, such as
                // "Standard Deviation" or the Type of a distribution finding content.
                statistics.Columns.Add("Statistics", typeof(string));
                statistics.Columns.Add("Data", typeof(double));
                Dictionary<string, double> metricPair = new Dictionary<string, double>();
                metricPair.Add("Min", analysis.Measures[0].Min);
                metricPair.Add("Max", analysis.Measures[0].Max);
                metricPair.Add("25%", GetValueByPercentage(oneDimensionalList, 0.25));
                metricPair.Add("75%", GetValueByPercentage(oneDimensionalList, 0.75));
                metricPair.Add("Mean", analysis.Measures[0].Mean);
                metricPair.Add("Median", analysis.Measures[0].Median);
                metricPair.Add("Mode", analysis.Measures[0].Mode);
                metricPair.Add("Standard Deviation", analysis.Measures[0].StandardDeviation);
                metricPair.Add("Coefficient of Variation", GlobalDefinitions.GetCoefficientOfVariation(analysis.Measures[0].StandardDeviation, analysis.Measures[0].Mean));
                foreach (KeyValuePair<string, double> p in metricPair)
                {
                    statistics.Rows.Add(new object[] { p.Key, p.Value });
                }

            }
            // When Accord reports no measures the table is returned with no columns and no rows.
            return statistics;
        }

        public double GetValueByPercentage(double[] sortedOneDimensionalArray, double percentage)
        {
            double result = 0;
            if (sortedOneDimensionalArray == null)
            {
                return result;
            }
            var n = sortedOneDimensionalArray.Length;
            if (n == 0)
            {
                return result;
            }
            else if (n == 1)
            {
                return sortedOneDimensionalArray[0];
            }
            // Linear interpolation between neighbouring ranks: for [10, 20, 30, 40] and 0.25,
            // position is 0.25*3+1 = 1.75, so the result is 10 + 0.75*(20-10) = 17.5; 0.75 gives
            // position 3.25 and 30 + 0.25*10 = 32.5.
            double position = percentage * (n - 1) + 1;
            int integer = (int)position;
            double fractional = position - integer;
            return sortedOneDimensionalArray[integer - 1] + fractional * (sortedOneDimensionalArray[integer] - sortedOneDimensionalArray[integer - 1]);
        }

    }
}
