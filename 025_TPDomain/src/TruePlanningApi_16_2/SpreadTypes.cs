namespace TruePlanningApi_16_2
{
	using System.Runtime.InteropServices;

	[TypeIdentifier("35093ccf-b0b4-4c76-bc9d-19d31a9d9211", "TruePlanningApi_16_2.SpreadTypes")]
	public enum SpreadTypes
	{
		/// <summary>
		/// The values come from position, Cumulative=0, Rate=1 and Total=2, and COM sees these
		/// integers.
		/// </summary>
		Cumulative,
		Rate,
		Total
	}
}
