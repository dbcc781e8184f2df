namespace TruePlanningApi_16_2
{
	using System.Runtime.InteropServices;

	[TypeIdentifier("35093ccf-b0b4-4c76-bc9d-19d31a9d9211", "TruePlanningApi_16_2.UnitCostUnits")]
	public enum UnitCostUnits
	{
		/// <summary>
		/// The values come from position, CurrencyPerHour=0 and CurrencyPerYear=1, and reordering
		/// changes what COM receives.
		/// </summary>
		CurrencyPerHour,
		CurrencyPerYear
	}
}
