using System;
using System.Collections.Generic;
using System.Linq;

namespace CalmeBexApiBL
{
    /// <summary>
    /// Class that stores all relevant calibration data about one run of the IGUI or APi's Calibrate
    /// so that it can be created in an Excel workbook
    /// </summary>
    public class CalibrationAttemptData
    {
        /// <summary>
        /// The standardized capability that was calibrated
        /// </summary>
        public string CapabilityName { get; set; }

        /// <summary>
        /// The cost object that contained the capability
        /// </summary>
        public string CostObjectName { get; set; }

        /// <summary>
        /// The cost methodology input that was used to calibrate the capability
        /// </summary>
        public string InputName { get; set; }

        /// <summary>
        /// Maximum allowable iterations to reach a solution
        /// </summary>
        public int MaxIteraions { get; set; }

        /// <summary>
        /// Iterations actually used
        /// </summary>
        public int UsedIterations { get; set; }

        /// <summary>
        /// Hours from the SRR table (being stored in my CapPolo fragment)
        /// </summary>
        public double CapabilityHours { get; set; }

        /// <summary>
        /// Total hours within the Tp build
        /// </summary>
        public double TotalAssemblyHours { get; set; }

        /// <summary>
        /// Percentage hours of total TP assembly hours
        /// </summary>
        public double CalculatedPercent { get; set; }

        /// <summary>
        /// Target hours for the entire cost object
        /// </summary>
        public double TargetHours { get; set; }

        /// <summary>
        /// Summed hours of the capability
        /// </summary>
        public double StartHours { get; set; }

        /// <summary>
        /// End hours of capability after calibration
        /// </summary>
        public double EndHours { get; set; }

        /// <summary>
        /// Original input value of cost methodology parameter
        /// </summary>
        public double StartInputValue { get; set; }

        /// <summary>
        /// Calibrated input value for cost methodology parameter
        /// </summary>
        public double EndInputValue { get; set; }

        /// <summary>
        /// Tolerance the user inputted for the algorithm
        /// </summary>
        public double Tolerance { get; set; }

        /// <summary>
        /// Comment about the calibration attempt
        /// </summary>
        public string Comment { get; set; }

        /// <summary>
        /// The timestamp of the first calibration attempt
        /// </summary>
        public DateTime timestamp { get; private set; }

        /// <summary>
        /// The timestamp is taken from the local clock when the object is built and cannot be
        /// changed later, so create the object when the attempt starts.
        /// </summary>
        public CalibrationAttemptData()
        {
            MaxIteraions = 0;
            UsedIterations = 0;
            StartHours = 0;
            EndHours = 0;
            Tolerance = 0;
            timestamp = DateTime.Now;
        }

        /// <summary>
        /// List of source report headers for the calibration attempt, you can add to this
        /// </summary>
        /// <returns></returns>
        public static List<string> GetHeaders()
        {
            // Each header pairs by position with an entry of GetAllValues, so both lists must keep
            // the same 16 entries in the same order.
            List<string> retHeaders = new List<string>();
            retHeaders.Add("Capability Name");
            retHeaders.Add("Cost Object Name");
            retHeaders.Add("Input Name");
            retHeaders.Add("Tolerance");
            retHeaders.Add("Max Iterations");
            retHeaders.Add("Used Iterations");
            retHeaders.Add("Capablity Hours From SRR");
            retHeaders.Add("Total TP Assembly Hours");
            retHeaders.Add("Start Hours");
            retHeaders.Add("Calculated Percent");
            retHeaders.Add("Target Hours");
            retHeaders.Add("End Hours");
            // These two columns hold StartInputValue and EndInputValue, which are at positions 12
            // and 13 (zero-based) in GetAllValues.
            retHeaders.Add("Start Functional Complexity");
            retHeaders.Add("End Functional Complexity");
            retHeaders.Add("Comment");
            retHeaders.Add("Timestamp");

            return retHeaders;
        }

        /// <summary>
        /// Returns all stored info in an ordered list. If you add anything, update GetHeaders!
        /// </summary>
        /// <returns></returns>
        public List<string> GetAllValues()
        {
            List<string> retValues = new List<string>();
            // A null name or comment goes into the list as a null entry, not as an empty string.
            retValues.Add(CapabilityName);
            retValues.Add(CostObjectName);
            retValues.Add(InputName);
            // Numbers are formatted with the current culture, so the decimal separator follows the
            // machine settings.
            retValues.Add(Tolerance.ToString());
            retValues.Add(MaxIteraions.ToString());
            retValues.Add(UsedIterations.ToString());
            retValues.Add(CapabilityHours.ToString());
            retValues.Add(TotalAssemblyHours.ToString());
            retValues.Add(StartHours.ToString());
            retValues.Add(CalculatedPercent.ToString());
            retValues.Add(TargetHours.ToString());
            retValues.Add(EndHours.ToString());
            retValues.Add(StartInputValue.ToString());
            retValues.Add(EndInputValue.ToString());
            retValues.Add(Comment);

            // The local timestamp minus the 1970 epoch gives local wall-clock seconds rather than
            // UTC seconds. For example, a timestamp one day after the epoch yields 86400.
            TimeSpan ts = timestamp - new DateTime(1970, 1, 1);
            // The cast drops fractional seconds, so 86400.9 becomes 86400.
            int u = (int)ts.TotalSeconds;
            retValues.Add(u.ToString());

            return retValues;
        }
    }
}
