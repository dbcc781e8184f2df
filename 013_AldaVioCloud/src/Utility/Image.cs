using System;
using System.Drawing;
using System.Windows.Forms;

namespace AldaVio.Utility
{
    /// <summary>
    /// Button images sized for the screen's resolution: sizes are given at 96 dpi and grow with it.
    /// </summary>
    public static class Image
    {
        /// <summary>
        /// Resizes the button's own image to a square of the given side, or to the image's own size
        /// when the side is negative.
        /// </summary>
        public static void AdjustButtonImageSize(Button button, int size)
        {
            if (button == null || button.Image == null)
                return;
            Size target = size < 0 ? button.Image.Size : new Size(size, size);
            SetButtonImage(button, new Bitmap(button.Image), target);
        }

        public static void SetButtonImage(Button button, Bitmap image, Size size)
        {
            if (button == null || image == null)
                return;
            float scale;
            using (Graphics graphics = button.CreateGraphics())
            {
                scale = graphics.DpiX / 96f;
            }
            Size scaled = new Size((int)Math.Round(size.Width * scale), (int)Math.Round(size.Height * scale));
            button.Image = scaled == image.Size ? image : new Bitmap(image, scaled);
        }
    }
}
