namespace TruePlanningApi_16_2
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// The application's open projects, by position from 0.
    /// </summary>
    [ComImport]
    [Guid("6D0F8C1E-8B0B-4C7A-9F4E-2B1C3A5D7E90")]
    public interface Projects
    {
        [DispId(0)]
        Project this[[In] int Index] { [DispId(0)] [return: MarshalAs(UnmanagedType.Interface)] get; }

        [DispId(-531)]
        int Count { [DispId(-531)] get; }
    }
}
