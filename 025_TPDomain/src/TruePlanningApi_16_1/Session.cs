namespace TruePlanningApi_16_1
{
    using System.Collections;
    using System.Runtime.InteropServices;

    /// <summary>
    /// A login to one connection: its projects, and the logout.
    /// </summary>
    [ComImport]
    [Guid("c74c7dd4-b3c8-4e70-898a-3bbf28304ba9")]
    public interface Session
    {
        IEnumerable Projects { get; }

        void Logout();
    }
}
