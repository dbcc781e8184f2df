/*
 * Holds the settings and running state of one calibration. The strings name the cost objects,
 * inputs A and B and the metrics involved; the tolerance and try limit bound the search; the
 * current, high, low and mid values, the S and E bounds and steps and TryCnt track its progress.
 * Target limits, the original input and target values, the row, the element name, the result
 * message and the completion and inversion flags complete the record.
 */
namespace TruePlanningXLDomain
{
    public class CalibrationData
    {
        /// <summary>
        /// A new instance starts with tolerance 0.01, a limit of 100 tries and CalibrationComplete
        /// false; every other number starts at 0, every flag at false and every string at null.
        /// </summary>
        public CalibrationData()
        {
            this.CalibrationTolerance = 0.01;   //  Set the defaults
            this.CalibrationMaxTries = 100;   //  Set the defaults
            this.CalibrationComplete = false;
        }

        public string CalibrationCOA { get; set; }
        public string CalibrationCOB { get; set; }
        public string CalibrationCOMetric { get; set; }
        public string CalibrationInputA { get; set; }
        public string CalibrationInputB { get; set; }
        public string CalibrationMetric { get; set; }

        public double CalibrationTolerance { get; set; }
        public int CalibrationMaxTries { get; set; }

        public double CurTargetValue { get; set; }

        public double CurMidVal { get; set; }
        public double CurHighVal { get; set; }
        public double CurLowVal { get; set; }
        public double CurMidSVal { get; set; }
        public double CurMidEVal { get; set; }

        public double HighValS { get; set; }
        public double LowValS { get; set; }
        public double HighValE { get; set; }
        public double LowValE { get; set; }

        public double DecS { get; set; }
        public double DecE { get; set; }
        public int TryCnt { get; set; }

        public double MaxTarget { get; set; }
        public double MinTarget { get; set; }

        public string ResultMsg { get; set; }

        public int Row { get; set; }
        public string PbsElementName { get; set; }

        public bool CalibrationComplete { get; set; }

        public double OriginalInputAVal { get; set; }
        public double OriginalInputBVal { get; set; }

        public double OriginalTargetValue { get; set; }
        public bool IsInverted { get; set; }
    }
}
