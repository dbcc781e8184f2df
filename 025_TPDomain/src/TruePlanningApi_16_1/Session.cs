/*
 * Declares the COM session interface. Four read-only getters each return a collection as a COM
 * interface pointer, and Logout ends the session. Every getter is an InternalCall that the runtime
 * forwards to the COM object.
 */
namespace TruePlanningApi_16_1
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    /// <summary>
    /// Projects, escalations, cost object definitions and countries are all reached through this
    /// object.
    /// </summary>
    [CompilerGenerated()]
    [Guid("c74c7dd4-b3c8-4e70-898a-3bbf28304ba9")]
    [ComImport()]
    public interface Session
    {

        /// <summary>
        /// Projects leads on to creating and importing projects through Projects.New and
        /// Projects.Import.
        /// </summary>
        [DispId(2)]
        Projects Projects
        {
            // The getter carries the same DispId as its property, so a late-bound caller and this
            // declaration reach one COM member.
            [DispId(2)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(3)]
        GlobalEscalations GlobalEscalations
        {
            [DispId(3)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [DispId(4)]
        CostObjectDefinitions CostObjectDefinitions
        {
            [DispId(4)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        /// <summary>
        /// Countries is read-only here, and Project.Country and Projects.New also take a Country.
        /// </summary>
        [DispId(5)]
        Countries Countries
        {
            [DispId(5)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        /// <summary>
        /// Declared after the properties. Early-bound calls rely on declaration order, so keep it
        /// last.
        /// </summary>
        [DispId(8)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Logout();
    }
}
