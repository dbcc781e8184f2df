/*
 * Carries two public lists that each pair an ExcelData with an int, and has no logic of its own.
 */
using System.Collections.Generic;
using System;

namespace TruePlanningXLDomain
{
	public class DynamicCalculatorInfo
	{
		public List<Tuple<ExcelData, int>> visibleCalcInfoList;
		public List<Tuple<ExcelData, int>> OutputList;
	}
}
