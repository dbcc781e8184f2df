/*
 * Holds one value placed by row and column, with info text and a table identifier.
 */
namespace TrueViewerDomain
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
