/*
 * Units for WorksheetResource.UnitCost, where per hour is 0 and per year is 1.
 */
namespace TruePlanningApi_16_2
{
	using System.Runtime.InteropServices;

	public enum UnitCostUnits
	{
		CurrencyPerHour,
		CurrencyPerYear
	}
}
