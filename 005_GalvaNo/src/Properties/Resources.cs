using System.Drawing;

namespace GalvaNo.Properties
{
    /// <summary>
    /// The part's images. The first commit ships none of them, so each is a blank placeholder of
    /// its kind: the template preview and the searching animation are plain bitmaps, the search
    /// and stop-search buttons take a plain filled square (Blank.ico), so the buttons are seen.
    /// </summary>
    internal static class Resources
    {
        internal static Image defaultTemplate
        {
            get { return Blank(120, 150); }
        }

        internal static Image downloading
        {
            get { return Blank(32, 32); }
        }

        internal static Icon search
        {
            get { return BlankIcon(); }
        }

        internal static Icon stopSearch
        {
            get { return BlankIcon(); }
        }

        private static Bitmap Blank(int width, int height)
        {
            Bitmap bitmap = new Bitmap(width, height);
            using (Graphics graphics = Graphics.FromImage(bitmap))
            {
                graphics.Clear(Color.WhiteSmoke);
            }
            return bitmap;
        }

        private static Icon BlankIcon()
        {
            return new Icon(typeof(Resources).Assembly.GetManifestResourceStream("GalvaNo.Properties.Blank.ico"));
        }
    }
}
