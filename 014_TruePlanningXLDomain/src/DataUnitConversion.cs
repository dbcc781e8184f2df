/*
 * Holds a data unit, its measurement, a double factor and an integer type, with no logic.
 */
namespace TruePlanningXLDomain
{
	public class DataUnitConversion
	{
		public string DataUnit { get; set; }

		public double CVFactor { get; set; }

		public string Measurement { get; set; }

		public int Type { get; set; }
	}
}
