/*
 * The entry point to the application. From it a caller reaches projects, connections, global
 * escalations, countries, cost-object definitions and activity types; creates or opens projects;
 * logs in on a connection; and builds or fetches grids of data. Grid work runs through a
 * GridOptions made by NewGridOptions, which GetDataSet and CreateDataSet take, and
 * RunBatchCalibrations also returns a DataSet. Application derives from this interface and carries
 * the same GUID, so both name one COM interface. Members without DispId or MarshalAs use default
 * COM marshalling: strings as BSTR and objects as VARIANT.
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
    /// IApplication interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("0C1BC4FC-02B6-4BB9-87C0-B1C2124E8FC7")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface IApplication
    {
        /// <summary>The open projects.</summary>
        Projects Projects { get; }


        /// <summary>
        /// Connections comes back as an interface pointer. Login takes an object, so a connection
        /// from here reaches Login wrapped in a VARIANT.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        Connections Connections {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(2)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }

        [System.Runtime.InteropServices.DispIdAttribute(9)]
        GlobalEscalations GlobalEscalations {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(9)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }

        [System.Runtime.InteropServices.DispIdAttribute(10)]
        Countries Countries {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(10)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }

        [System.Runtime.InteropServices.DispIdAttribute(13)]
        CostObjectDefinitions CostObjectDefinitions {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(13)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }

        /// <summary>
        /// Only Name is required. Country and GlobalEscalation are interfaces, connString is a
        /// VARIANT and PPPYear is an int, all marked optional, so an omitted PPPYear reaches the
        /// application as 0.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(20)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        Project NewProject([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)] Country Country, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)] GlobalEscalation GlobalEscalation, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object connString, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] int PPPYear);

        /// <summary>
        /// OpenProject takes a file path plus an optional owner name and connection string; both
        /// are VARIANTs, so either may be omitted.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(21)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        Project OpenProject([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string filePath, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object OwnerName, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object connString);

        /// <summary>
        /// GridType passes as a BSTR, and the returned GridOptions then takes features through
        /// SetFeatureValue or SetFeatureList.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(25)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        GridOptions NewGridOptions([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string GridType);

        [System.Runtime.InteropServices.DispIdAttribute(26)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void GetGridOptions([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)] GridOptions GridOptions);

        /// <summary>
        /// GetDataSet takes a GridOptions and returns a DataSet, whose grids are read with GetGrid
        /// and the descriptor methods.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(27)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        DataSet GetDataSet([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)] GridOptions GridOptions);

        [System.Runtime.InteropServices.DispIdAttribute(28)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void CloseApplication();

        /// <summary>
        /// Login's parameter is object, so the connection goes across as a VARIANT wrapping its
        /// interface pointer; the call returns a Session.
        /// </summary>
        Session Login(object connection);

        ActivityTypes ActivityTypes { get; }

        /// <summary>
        /// CreateDataSet takes the grid as object, so an array passed here goes as a VARIANT.
        /// Unlike GetDataSet, it returns nothing.
        /// </summary>
        void CreateDataSet(GridOptions GridOptions, object Grid);

        /// <summary>
        /// RunBatchCalibrations takes a file path, the names of the input, target and cost object,
        /// a double tolerance, an iteration count, and a start and end DateTime, which go across as
        /// OLE dates. It returns its results as a DataSet.
        /// </summary>
        DataSet RunBatchCalibrations(string filePath, string inputName, string targetName, string costObjectName, double tolerance, int iterations, DateTime start, DateTime end);
    }
}
