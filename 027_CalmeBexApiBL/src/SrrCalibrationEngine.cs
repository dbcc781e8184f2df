/*
 * GetHoursForAssembly always returns null, so any caller gets no hours data.
 */
namespace CalmeBexApiBL
{
    public class SrrCalibrationEngine : ISrrCailbrationEngine
    {
        public System.Collections.Generic.SortedDictionary<string, double> GetHoursForAssembly()
        {
            return null;
        }
    }
}
