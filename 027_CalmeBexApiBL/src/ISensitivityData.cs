/*
 * Contract that charts a 2-D data array into a file and returns a trend-line equation using a
 * chosen number of decimal places.
 */
namespace CalmeBexApiBL
{
    public interface ISensitivityData
    {
        void CreateChart(object[,] data, string fileName, string inputName, string xAxisName, string yAxisName);

        string GetTrendLineEquation(object[,] data, int decimalPlaces);
    }
}
