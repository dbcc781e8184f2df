/*
 * Holds an object grid with escCnt and colCnt counts, initially null and zero.
 */
namespace TPDomain
{
  public class EscalationData
  {
    public object[,] values { get; set; }
    public int escCnt { get; set; }
    public int colCnt { get; set; }

    public EscalationData()
    {
      this.values = null;
      this.escCnt = 0;
      this.colCnt = 0;
    }
  }
}
