namespace TruePlanningApi_16_2
{
	using System.Runtime.InteropServices;

	[TypeIdentifier("35093ccf-b0b4-4c76-bc9d-19d31a9d9211", "TruePlanningApi_16_2.ResourceTypes")]
	public enum ResourceTypes
	{
		/// <summary>
		/// The implicit values Labor=0, Material=1 and OtherCost=2 are what cross COM, so keep this
		/// order.
		/// </summary>
		Labor,
		Material,
		OtherCost
	}
}
