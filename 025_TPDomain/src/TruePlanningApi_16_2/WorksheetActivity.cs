/*
 * One activity within a worksheet cost object, holding a settable multiplier and the
 * WorksheetResources collection beneath it.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Runtime.InteropServices;
    
    [ComImport, Guid("961A3FB8-4B6A-4E81-9E8F-1FF1EAF7FA82")]
    public interface WorksheetActivity
    {
        // Properties
        [DispId(2)]
        string Name { [DispId(2)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        /// <summary>
        /// Multiplier is the only writable value here, since Name is read-only.
        /// </summary>
        [DispId(3)]
        double Multiplier { [DispId(3)] get; [DispId(3)] [param: In] set; }

        [DispId(4)]
        WorksheetResources WorksheetResources { [DispId(4)] [return: MarshalAs(UnmanagedType.Interface)] get; }
    }
}
