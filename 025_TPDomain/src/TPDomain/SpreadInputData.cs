/*
 * A named spread-input grid with its counts, plus fixed row and column positions; isSpreadCol and
 * levelCol both point at column 1, and Name starts empty.
 */
namespace TPDomain
{
  public class SpreadInputData
  {
    public const int isSpreadRow = 1;
    public const int HeaderRow = 2;
    public const int firstCORow = 3;

    public const int isSpreadCol = 1;
    public const int levelCol = 1;
    public const int firstMonthCol = 4;

    public const int COOrderDelta = 3;

    public string Name { get; set; }
    public object[,] values { get; set; }
    public int coCnt { get; set; }
    public int colCnt { get; set; }

    public SpreadInputData()
    {
      this.Name = string.Empty;
      this.values = null;
      this.coCnt = 0;
      this.colCnt = 0;
    }
  }
}
