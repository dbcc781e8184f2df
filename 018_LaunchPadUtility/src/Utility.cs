using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace LaunchPadUtility
{
    public static class UtilityCollection
    {
        public const string DEBUG_NORMAL = "Normal";
        public const string DEBUG_VERBOSE = "Verbose";
    }

    public static class Utility
    {
        /// <summary>
        /// Wraps a command-line argument in double quotes.
        /// </summary>
        public static string AddQuotes(string text)
        {
            return "\"" + text + "\"";
        }

        /// <summary>
        /// File names (without folder) of the icons in the Images folder beside the program.
        /// </summary>
        public static List<string> GetImageFileList()
        {
            string folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Images");
            if (!Directory.Exists(folder)) return new List<string>();
            return Directory.GetFiles(folder).Select(Path.GetFileName).ToList();
        }
    }

    /// <summary>
    /// Keeps the icons as PNG files in one folder, named after the cost object.
    /// </summary>
    public class FolderImageHandler : IImageHandler
    {
        private readonly string folder;

        public FolderImageHandler(string folder)
        {
            this.folder = folder;
        }

        public void SaveImage(object image, string name)
        {
            Directory.CreateDirectory(folder);
            ((System.Drawing.Image)image).Save(Path.Combine(folder, name + ".png"), System.Drawing.Imaging.ImageFormat.Png);
        }

        public byte[] GetImageData(string name)
        {
            string file = Path.Combine(folder, name + ".png");
            return File.Exists(file) ? File.ReadAllBytes(file) : null;
        }
    }
}
