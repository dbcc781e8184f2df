/*
 * Configures a grid request through named features, each set either to a single string value or to
 * a list. IApplication.NewGridOptions creates one, and GetDataSet, GetGridOptions and
 * CreateDataSet take it.
 */
namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// GridOptions interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("51C08E87-5A2D-478E-9856-846FDDDC1576")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface GridOptions
    {

        [System.Runtime.InteropServices.DispIdAttribute(4)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void SetFeatureValue([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string featureName, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Value);

        /// <summary>
        /// SetFeatureList has no MarshalAs, so its object value goes as a VARIANT and can carry an
        /// array, while SetFeatureValue sends BSTR strings only.
        /// </summary>
        void SetFeatureList(string featureName, object Value);
    }
}
