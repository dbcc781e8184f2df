/*
 * Resource categories whose implicit values 0, 1 and 2 must match the COM side.
 */
namespace TruePlanningApi_16_2
{
	using System.Runtime.InteropServices;

	public enum ResourceTypes
	{
		Labor,
		Material,
		OtherCost
	}
}
