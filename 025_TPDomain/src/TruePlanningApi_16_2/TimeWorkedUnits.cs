/*
 * Units for WorksheetResource.TimeWorked, where hours per week is 0 and hours per year is 1.
 */
namespace TruePlanningApi_16_2
{
	using System.Runtime.InteropServices;

	public enum TimeWorkedUnits
	{
		HoursPerWeek,
		HoursPerYear
	}
}
