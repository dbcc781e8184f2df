namespace TruePlanningApi_16_2
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    [CompilerGenerated()]
    [Guid("8531572A-67CA-4110-BC23-CC268D038BEB")]
    [ComImport()]
    [DefaultMember("Item")]
    public interface InputDefinitions : System.Collections.IEnumerable
    {

        /// <summary>
        /// DispId -4 is the standard new-enum id. The custom marshaler wraps the server's
        /// IEnumVARIANT as an IEnumerator so that foreach works.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef=typeof(EnumeratorToEnumVariantMarshaler), MarshalCookie="9EC3392E-C8CF-4173-8BD0-6C2B26A9DBC0")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();

        InputDefinition ItemByInternalName(string internalName);
    }
}
