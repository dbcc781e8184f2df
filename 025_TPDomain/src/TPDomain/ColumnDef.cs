/*
 * Fixed column numbers, starting at 1, for several sheet layouts, plus helpers that append the
 * cost-object sheet's header captions to a caller's list.
 */
using System.Collections.Generic;

namespace TPDomain
{
	public class ColumnDef
	{
    // COSheet columns
    public const int OrderCol = 1;
		public const int IndentCol = 2;
		public const int CODefNameCol = 3;
		public const int COCustNameCol = 4;
    public const int WorksheetSetCol = 5;
    public const int FirstInputCol = 6;

    // ECOBase Year 
    public const int EconBaseYearCol = 5;

    // CWBSMonth sheet contants
    public const int FirstMonthCol = 6;

    // EscalationRate sheet contants
    public const int FirstDateCol = 5;

    /// <summary>
    /// Appends the five captions in the order of OrderCol through WorksheetSetCol, so the next
    /// column, FirstInputCol (6), follows them; existing entries are kept, and a null list throws.
    /// </summary>
    public static void GetCOSheetHeaders( ref List<string> iList )
    {
      iList.Add( "Order" );
      iList.Add( "Level" );
      iList.Add( "Cost Object Name" );
      iList.Add( "Cost Object Custom Name" );
      iList.Add( "Worksheet Set" );
    }

    /// <summary>
    /// Same five captions followed by a sixth, which therefore takes position 6.
    /// </summary>
    public static void GetCOSheetHeadersWithNotes(ref List<string> iList)
    {
      iList.Add("Order");
      iList.Add("Level");
      iList.Add("Cost Object Name");
      iList.Add("Cost Object Custom Name");
      iList.Add("Worksheet Set");
      iList.Add("Cost Object Note");
    }
  }
}
