/*
 * Holds one chart's data grid, axis titles and file details; HasData returns the sum of the grid's
 * first column rather than a yes/no answer.
 */
using System;

namespace TPDomain
{
  public class ChartData
  {
    public object[,] DataPoints { get; set; }
    public string ChartName { get; set; }
    public string XAxisName { get; set; }
    public string YAxisName { get; set; }
    public string fileName { get; set; }
    public string trendLine { get; set; }
    public string InputName { get; set; }

    public double HasData()
    {
      double sum = 0.0;

      for (int i = 0; i < DataPoints.GetLength(0); i++)
      {
        sum = sum + Convert.ToDouble(DataPoints[i, 0]);
      }

      return sum;
    }
  }
}
