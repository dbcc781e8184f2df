/*
 * Maps a TruePlanning version string to a bridge built with the string mapper.
 * GetValidVersionString first normalizes an arbitrary version string.
 */
using LaunchPadUtility;
using EMViewerLib.Domain;

namespace EMViewerLib.DAL
{
	public static class TPBridgeFactory
	{
		public enum BridgeType
		{
			Undefined,
			Test,
			Prod
		}

		/// <summary>
		/// Returns null for any string without a case here, including "TruePlanning_12_1" through
		/// "TruePlanning_14_1".
		/// </summary>
		public static ITruePlanningBridge GetTPBridge(string TPVersion, IStringMapper sm, IEMVLog log)
		{
			ITruePlanningBridge tpb = null;
			switch (TPVersion)
			{
				case "TruePlanning_14_2":
					tpb = new TP2014SR2Bridge(sm);
					break;
				case "TruePlanning_14_3":
					tpb = new TP2014SR3Bridge(sm);
					break;
				case "TruePlanning_16_0":
					tpb = new TP2016Bridge(sm);
					break;
				case "TruePlanning_16_1":
					tpb = new TP2016SR1Bridge(sm);
					break;
				case "TruePlanning_16_2":
					tpb = new TP2016SR2Bridge(sm);
					break;
			}
			return tpb;
		}

		public static string GetValidVersionString(string TPVersion)
		{
			// Stays empty for 12_1 through 14_1, and an empty string then makes GetTPBridge return
			// null. Any unlisted string, e.g. "TruePlanning_17_0", becomes "TruePlanning_16_2".
			string validVerStr = string.Empty;
			switch (TPVersion)
			{
				//no bridges have been created for these versions yet
				case "TruePlanning_12_1":
				case "TruePlanning_12_2":
				case "TruePlanning_14_0":
				case "TruePlanning_14_1":
					break;

				case "TruePlanning_14_2":
				case "TruePlanning_14_3":
				case "TruePlanning_16_0":
				case "TruePlanning_16_1":
				case "TruePlanning_16_2":
					validVerStr = TPVersion;
					break;
				default:
					//set to latest version by default
					validVerStr = "TruePlanning_16_2";
					break;
			}
			return validVerStr;
		}
	}
}
