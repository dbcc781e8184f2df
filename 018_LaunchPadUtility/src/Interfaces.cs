using System.Collections.Generic;

namespace LaunchPadUtility
{
    /// <summary>
    /// Extracts and packs the zip archives that carry map files to and from the external products.
    /// </summary>
    public interface IZipHandler
    {
        List<string> ExtractFiles(string path, string fileName, string targetPath);
        void CompressFiles(List<string> filesToAdd, string path, string fileName);
    }

    /// <summary>
    /// Turns a user-facing key (CtxMenu_*, Err_*, Value_Default_*) into its text.
    /// </summary>
    public interface IStringMapper
    {
        string GetValue(string key);
    }

    /// <summary>
    /// Keeps the cost-object icons: the bridges save them by internal name, the trees read them back.
    /// </summary>
    public interface IImageHandler
    {
        void SaveImage(object image, string name);
        byte[] GetImageData(string name);
    }
}
