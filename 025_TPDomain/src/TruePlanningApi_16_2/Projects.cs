namespace TruePlanningApi_16_2
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// The application's open projects.
    /// </summary>
    [ComImport]
    [Guid("6C0E1A53-2F4B-4C1E-9A57-3E2D8B1F0A16")]
    public interface Projects : System.Collections.IEnumerable
    {
        /// <summary>The open project of that id, or null.</summary>
        Project ItemById([In, MarshalAs(UnmanagedType.BStr)] string Id);
    }
}
