/*
 * Holds one cell value with its row, column, table id and a free-text info string.
 */
namespace TruePlanningXLDomain
{
    public class TPTuple
    {
        public int Row { get; set; }
        public int Column { get; set; }
        public object Value { get; set; }
        public string Info { get; set; }
        public string TableId { get; set; }
    }
}
