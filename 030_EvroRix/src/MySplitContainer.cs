using System.Windows.Forms;

namespace EvroRix
{
    /// <summary>
    /// SplitContainer for custom cursor
    /// </summary>
    public class MySplitContainer : SplitContainer
    {
        /// <summary>
        /// For overidding the default cursor
        /// </summary>
        /// <param name="msg"></param>
        protected override void WndProc(ref Message msg)
        {
            // The base handler runs first so it sets its split cursor, which is then swapped for
            // the sizing cursor.
            base.WndProc(ref msg);

            if (Cursor.Current == Cursors.HSplit)
            {
                Cursor.Current = Cursors.SizeNS;
            }
            else if (Cursor.Current == Cursors.VSplit)
            {
                Cursor.Current = Cursors.SizeWE;
            }
        }
    }
}
