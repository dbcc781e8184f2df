/*
 * Object grid with coCnt and colCnt fields, starting null and zero.
 */
namespace TPDomain
{ 
  public class ScheduleData
  {
    public object[,] values;
    public int coCnt;
    public int colCnt;

    public ScheduleData()
    {
      this.values = null;
      this.coCnt = 0;
      this.colCnt = 0;
    }
  }
}
