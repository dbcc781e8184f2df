/*
 * Three spread modes whose implicit values 0 to 2 cross COM as integers.
 */
namespace TruePlanningApi_16_2
{
	using System.Runtime.InteropServices;

	public enum SpreadTypes
	{
		Cumulative,
		Rate,
		Total
	}
}
