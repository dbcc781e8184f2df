using System.Drawing;

namespace SSDSAddIn.Properties
{
    /// <summary>
    /// The part's images. The first commit ships none, so the ribbon buttons' image is a blank
    /// placeholder.
    /// </summary>
    internal static class Resources
    {
        internal static Image TruePlanner_16_2
        {
            get
            {
                Bitmap bitmap = new Bitmap(32, 32);
                using (Graphics graphics = Graphics.FromImage(bitmap))
                {
                    graphics.Clear(Color.WhiteSmoke);
                }
                return bitmap;
            }
        }
    }
}
