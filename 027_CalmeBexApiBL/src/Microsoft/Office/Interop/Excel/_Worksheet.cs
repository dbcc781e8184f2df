/*
 * Declares a trimmed Excel worksheet COM interface with just a name, selection, visibility, the
 * Cells, Rows, Columns and UsedRange ranges, and a range indexer. TypeIdentifier marks it as an
 * embedded interop type, which the runtime treats as the same type as the Excel interface with
 * this GUID. Each accessor is InternalCall with Runtime code, so it has no managed body and the
 * runtime forwards the call to the COM object by its DispId.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel {
    
    [ComImport, Guid("000208D8-0000-0000-C000-000000000046"), TypeIdentifier]
    public interface _Worksheet
    {
        [DispId(110)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)][DispId(110)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [param: In][param: MarshalAs(UnmanagedType.BStr)][DispId(110)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }

        /// <summary>
        /// LCIDConversion(1) makes the runtime add the caller's locale id as the unmanaged argument
        /// after Replace, which is optional and may be left out.
        /// </summary>
        [DispId(0xeb)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [LCIDConversion(1)]
        void Select([In][Optional][MarshalAs(UnmanagedType.Struct)] object Replace);
        
        /// <summary>
        /// Marshaled as a 4-byte int, so the XlSheetVisibility value crosses as its number;
        /// LCIDConversion(0) puts the locale id first in the unmanaged call.
        /// </summary>
        [DispId(0x22e)]
        XlSheetVisibility Visible { [return: MarshalAs(UnmanagedType.I4)][DispId(0x22e)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)][LCIDConversion(0)] get; [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)][LCIDConversion(0)][param: In][param: MarshalAs(UnmanagedType.I4)][DispId(0x22e)] set; }

        [DispId(0xee)]
        Range Cells { [return: MarshalAs(UnmanagedType.Interface)][DispId(0xee)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

        [DispId(0xf1)]
        Range Columns { [return: MarshalAs(UnmanagedType.Interface)][DispId(0xf1)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

        /// <summary>
        /// IndexerName makes this indexer compile as a property named Range, so C# reads a range as
        /// sheet[cell1] or sheet[cell1, cell2], with Cell2 optional.
        /// </summary>
        [IndexerName("Range"), DispId(0xc5)]
        Range this[[In][MarshalAs(UnmanagedType.Struct)] object Cell1, [In][Optional][MarshalAs(UnmanagedType.Struct)] object Cell2] { [DispId(0xc5)] [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

        [DispId(0x102)]
        Range Rows { [return: MarshalAs(UnmanagedType.Interface)][DispId(0x102)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

        [DispId(0x19c)]
        Range UsedRange { [DispId(0x19c)] [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)][LCIDConversion(0)] get; }    
    }
}
