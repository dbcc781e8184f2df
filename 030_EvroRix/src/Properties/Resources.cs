/*
 * Exposes the program's embedded images and icon as typed static properties over one lazily
 * created ResourceManager. Each property looks its name up again on every access and passes
 * Culture; when Culture is null, the ResourceManager uses the current UI culture.
 */
using System.Drawing;
using System.Globalization;
using System.Resources;

namespace EvroRix.Properties
{
    /// <summary>
    /// The program's images and icon, read from Resources.resx (blank placeholders).
    /// </summary>
    internal static class Resources
    {
        private static ResourceManager m_resourceManager;

        internal static ResourceManager ResourceManager
        {
            get
            {
                // Created on first use and reused afterwards. The base name must match the
                // embedded resources' name, or lookups throw MissingManifestResourceException.
                if (m_resourceManager == null)
                {
                    m_resourceManager = new ResourceManager("EvroRix.Properties.Resources", typeof(Resources).Assembly);
                }
                return m_resourceManager;
            }
        }

        /// <summary>
        /// Null unless set; a set culture makes lookups try that culture's satellite resources
        /// before falling back to the neutral ones.
        /// </summary>
        internal static CultureInfo Culture { get; set; }

        private static Bitmap Image(string name)
        {
            // A name with no entry gives null, and the cast passes null through, so a missing
            // image shows up as a null Bitmap rather than an error.
            return (Bitmap)ResourceManager.GetObject(name, Culture);
        }

        /// <summary>
        /// Read directly rather than through Image, because the object is an Icon, not a Bitmap.
        /// </summary>
        internal static Icon MainIcon { get { return (Icon)ResourceManager.GetObject("MainIcon", Culture); } }
        internal static Bitmap Calibrate { get { return Image("Calibrate"); } }
        internal static Bitmap CheckForUpdates { get { return Image("CheckForUpdates"); } }
        internal static Bitmap Close { get { return Image("Close"); } }
        internal static Bitmap Copy { get { return Image("Copy"); } }
        internal static Bitmap CreateFinding { get { return Image("CreateFinding"); } }
        internal static Bitmap Exit { get { return Image("Exit"); } }
        internal static Bitmap Export { get { return Image("Export"); } }
        internal static Bitmap ExportExcel { get { return Image("ExportExcel"); } }
        internal static Bitmap ExportFindings { get { return Image("ExportFindings"); } }
        internal static Bitmap Help { get { return Image("Help"); } }
        internal static Bitmap Import { get { return Image("Import"); } }
        internal static Bitmap ImportExcel { get { return Image("ImportExcel"); } }
        internal static Bitmap New { get { return Image("New"); } }
        internal static Bitmap Open { get { return Image("Open"); } }
        internal static Bitmap Options { get { return Image("Options"); } }
        internal static Bitmap Paste { get { return Image("Paste"); } }
        internal static Bitmap ResetWorkspace { get { return Image("ResetWorkspace"); } }
        internal static Bitmap RestoreWorkspace { get { return Image("RestoreWorkspace"); } }
        internal static Bitmap Save { get { return Image("Save"); } }
        internal static Bitmap SaveAs { get { return Image("SaveAs"); } }
        internal static Bitmap SaveToDatabase { get { return Image("SaveToDatabase"); } }
        internal static Bitmap SaveWorkspace { get { return Image("SaveWorkspace"); } }
        internal static Bitmap ShowColumn { get { return Image("ShowColumn"); } }
        internal static Bitmap ShowTab { get { return Image("ShowTab"); } }
        internal static Bitmap UnitConversion { get { return Image("UnitConversion"); } }
    }
}
