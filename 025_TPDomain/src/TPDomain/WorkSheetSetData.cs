/*
 * Carries a 2D value grid plus its row and column counts, starting with no grid and zero counts.
 */
namespace TPDomain
{
public class WorksheetSetData
    {
        public object[,] values { get; set; }
        public int rowCnt { get; set; }
        public int colCnt { get; set; }

        public WorksheetSetData()
        {
            this.values = null;
            this.rowCnt = 0;
            this.colCnt = 0;
        }
    }
}
