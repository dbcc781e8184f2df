namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// DataSet interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("947670FF-755A-4F24-8A2C-4F753B6A8AE3")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface DataSet
    {
        /// <summary>
        /// Gets a specified grid from data set.
        /// </summary>
        /// <param name="gridIndex">Index of the grid</param>
        /// <returns>Returns the grid from the data set</returns>
        [System.Runtime.InteropServices.DispIdAttribute(10)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        object[,] GetGrid([System.Runtime.InteropServices.In()] int gridIndex);

        /// <summary>
        /// Gets the row descriptor of the grid specified.
        /// </summary>
        /// <param name="gridIndex">Index of grid</param>
        /// <returns>Returns the row descriptors of the specified grid in data set</returns>
        [System.Runtime.InteropServices.DispIdAttribute(12)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        object[,] GetRowDescriptor([System.Runtime.InteropServices.In()] int gridIndex);

        /// <summary>
        /// Gets the column descriptor of the grid specified.
        /// </summary>
        /// <param name="gridIndex">Index of the grid</param>
        /// <returns>Returns the column descriptor of the specified grid</returns>
        [System.Runtime.InteropServices.DispIdAttribute(13)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        object[,] GetColumnDescriptor([System.Runtime.InteropServices.In()] int gridIndex);

        int GetRowCount(int Index);
        void SetGrid(int Index, GridOptions GridOptions, object Grid);

        int GetDataGridCount();
        void ClearData();
    }
}
