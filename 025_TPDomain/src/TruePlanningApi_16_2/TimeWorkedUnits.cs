namespace TruePlanningApi_16_2
{
	using System.Runtime.InteropServices;

	[TypeIdentifier("35093ccf-b0b4-4c76-bc9d-19d31a9d9211", "TruePlanningApi_16_2.TimeWorkedUnits")]
	public enum TimeWorkedUnits
	{
		/// <summary>
		/// The values come from position, HoursPerWeek=0 and HoursPerYear=1, and reordering changes
		/// what COM receives.
		/// </summary>
		HoursPerWeek,
		HoursPerYear
	}
}
