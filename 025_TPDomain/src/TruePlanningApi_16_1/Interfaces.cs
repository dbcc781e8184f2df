/*
 * Declares managed views of a COM automation library for cost estimating: an application root,
 * keyed collections of cost objects, countries and escalations, escalation and input records, and
 * a grid export path. Each interface marked ComImport is bound by its Guid to a COM interface, and
 * its members have no managed bodies, so the runtime forwards every call to the underlying COM
 * object. Callers start from IApplication, whose properties hand out the collections and whose
 * NewProject and OpenProject return projects. Grid data flows through a GridOptions made by
 * NewGridOptions, filled with feature values and then passed to GetDataSet, whose DataSet is read
 * one grid index at a time.
 */
namespace TruePlanningApi_16_1 {
    
    
    /// <summary>
    /// CostObjectDefinitions interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("EE9993DC-CB9E-4083-BD66-3D08D04DABFF")]
    [System.Reflection.DefaultMemberAttribute("Item")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface CostObjectDefinitions : System.Collections.IEnumerable  
    {
        
        /// <summary>
        /// DispId -4 is the standard COM enumerator id, so late-bound callers reach this member as
        /// the collection's enumerator. The custom marshaler wraps the returned COM IEnumVARIANT as
        /// a .NET IEnumerator. The new modifier hides IEnumerable.GetEnumerator so a foreach over
        /// the collection uses this COM-marshaled version.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(-4)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshal" +
            "ers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();
        
        /// <summary>
        /// Looks up one definition by its display name, which is sent to COM as a BSTR. The
        /// signature does not say what comes back when no definition matches, so callers should
        /// check the result before using it.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        CostObjectDefinition ItemByName([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name);
        
        /// <summary>
        /// Same lookup as ItemByName, but keyed on the internal name. It has its own dispatch id (4
        /// instead of 3), so the two lookups never share a dispatch slot.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        CostObjectDefinition ItemByInternalName([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string InternalName);
    }
    
    /// <summary>
    /// CostObjects interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("ABC04EF3-356C-43F1-94A6-50BF21FC987F")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface CostObjects : System.Collections.IEnumerable  
    {
        
        /// <summary>
        /// DispId 0 is the standard default-value id, so late-bound callers can index the
        /// collection without naming a member. The integer is passed to COM unchanged. The
        /// interface does not fix whether indexing starts at 0 or 1.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(0)]
        CostObject this[[System.Runtime.InteropServices.In()] int Index] {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(0)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }
        
        /// <summary>
        /// Reports how many cost objects the collection holds. Together with the indexer it
        /// supports a counted loop as an alternative to foreach.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(-531)]
        int Count {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(-531)]
            get;
        }
        
        /// <summary>
        /// Same enumerator pattern as in CostObjectDefinitions: the COM IEnumVARIANT is marshaled
        /// into a .NET IEnumerator, and the new modifier makes foreach bind to this member.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(-4)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshal" +
            "ers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();
        
        /// <summary>
        /// Finds a cost object by a string id sent as a BSTR, unlike the integer indexer, which
        /// takes a position.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        CostObject ItemById([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Id);
    }
    
    /// <summary>
    /// Countries interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("AC2E98C5-2D19-456C-849A-6BC69A6DE7C8")]
    [System.Reflection.DefaultMemberAttribute("Item")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface Countries : System.Collections.IEnumerable  
    {
        
        /// <summary>
        /// Gives the Countries collection the same foreach support through the standard COM
        /// enumerator id and marshaler. The Country items it yields can be passed to NewProject or
        /// Escalations.New.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(-4)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshal" +
            "ers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();
        
        /// <summary>
        /// Looks a country up by name. The result has the same type that Escalation.Country
        /// accepts, so it can be assigned there directly.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        Country ItemByName([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name);
    }
    
    /// <summary>
    /// Country interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("23262582-9A34-47F7-842B-C4E7E15801E4")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface Country
    {
        
        /// <summary>
        /// Returns the country name, marshaled from a COM BSTR. It is read-only, so countries are
        /// chosen from the collection rather than renamed.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        string Name {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(1)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
        }

        /// <summary>
        /// Has no DispId or marshaling attributes, so it gets the default string marshaling. In a
        /// ComImport interface, declaration order decides which vtable slot each member calls, so
        /// members here should not be reordered or inserted ahead of existing ones.
        /// </summary>
        string CurrencySymbol { get; }
    }
    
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
        System.Array GetGrid([System.Runtime.InteropServices.In()] int gridIndex);
        
        /// <summary>
        /// Gets the row descriptor of the grid specified.
        /// </summary>
        /// <param name="gridIndex">Index of grid</param>
        /// <returns>Returns the row descriptors of the specified grid in data set</returns>
        [System.Runtime.InteropServices.DispIdAttribute(12)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        System.Array GetRowDescriptor([System.Runtime.InteropServices.In()] int gridIndex);
        
        /// <summary>
        /// Gets the column descriptor of the grid specified.
        /// </summary>
        /// <param name="gridIndex">Index of the grid</param>
        /// <returns>Returns the column descriptor of the specified grid</returns>
        [System.Runtime.InteropServices.DispIdAttribute(13)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        System.Array GetColumnDescriptor([System.Runtime.InteropServices.In()] int gridIndex);

        /// <summary>
        /// Has no marshaling attributes, and its slot depends on its position after
        /// GetColumnDescriptor. It takes an integer index like the grid getters, and its result is
        /// presumably meant to size row loops over GetGrid output.
        /// </summary>
        int GetRowCount(int Index);
        /// <summary>
        /// Writes a grid at the given index, taking a GridOptions such as one made by
        /// IApplication.NewGridOptions. The grid arrives as a plain object, so its shape is not
        /// checked on the managed side.
        /// </summary>
        void SetGrid(int Index, GridOptions GridOptions, object Grid);

        /// <summary>
        /// Gives the number of grids. It serves as the upper limit when looping over the index that
        /// GetGrid, GetRowDescriptor and GetColumnDescriptor take.
        /// </summary>
        int GetDataGridCount();
        /// <summary>
        /// Clears the data held by this DataSet. Its effect on arrays returned earlier by GetGrid
        /// is not defined by this interface.
        /// </summary>
        void ClearData();
    }
    
    /// <summary>
    /// DataTypes interface for TruePlanning API 16.2.0.0
    /// </summary>
    public enum DataTypes
    {
        
        /// <summary>
        /// Each member has an explicit value running from 0 to 40 without gaps, so order in the
        /// source does not affect the numbers. Changing a number changes how any stored or passed
        /// integer maps back to a member.
        /// </summary>
        Text = 0,
        
        Long = 1,
        
        Number = 2,
        
        Date = 3,
        
        Weight = 4,
        
        Volume = 5,
        
        Percentage = 6,
        
        Boolean = 7,
        
        Duration = 8,
        
        Currency = 9,
        
        SoftwareSize = 10,
        
        CurrencyRate = 11,
        
        TimeWorked = 12,
        
        Availability = 13,
        
        Density = 14,
        
        CurrencyPerUnitWeight = 15,
        
        Length = 16,
        
        Lag = 17,
        
        Area = 18,
        
        CurrencyPerArea = 19,
        
        CurrencyPerSoftwareSize = 20,
        
        HoursPerSoftwareSize = 21,
        
        DefectsPerSoftwareSize = 22,
        
        Work = 23,
        
        Hours = 24,
        
        Defects = 25,
        
        FulltimeEquivalent = 26,
        
        Hourly = 27,
        
        Weekly = 28,
        
        Monthly = 29,
        
        CurrencyPerLength = 30,
        
        MilestoneInputDate = 31,
        
        MilestoneOutputDate = 32,
        
        Year = 33,
        
        Time = 34,
        
        Velocity = 35,
        
        HorsePower = 36,
        
        SelectionItem = 37,
        
        Equation = 38,
        
        CurrencyPerUnitVolume = 39,
        
        /// <summary>
        /// This is the highest value. The trailing comma allows a new member to be appended without
        /// touching this line.
        /// </summary>
        FireRate = 40,
    }
    
    /// <summary>
    /// Escalation interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("6696D1BF-0AA4-4C89-B20B-44F22ED340A6")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface Escalation
    {
        /// <summary>
        /// Gets or sets the name of the escalation
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        string Name {
            // The getter returns the name as a BSTR. It shares DispId 2 with the setter below, so
            // late-bound callers reach both through one property.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(2)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
            // Renames the escalation. The name is the key that Escalations.ItemByName looks up, so
            // after a rename later lookups must use the new name.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(2)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Gets or sets the country relating to the escalation. 
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        Country Country {
            // Returns the Country object tied to this escalation. Its type is the same one
            // returned by Countries.ItemByName.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(3)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
            // Accepts a Country, marshaled as a COM interface pointer, so a value taken from
            // IApplication.Countries can be assigned as is.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(3)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            set;
        }
        
        /// <summary>
        /// Gets or sets the start of the fiscal year for the escalation
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        int StartOfFiscalYear {
            // A plain integer with no marshaling attributes. The interface places no range on it,
            // so any integer is passed through to COM.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(4)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(4)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Gets or sets the value of the escalation
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(5)]
        [System.Runtime.CompilerServices.IndexerName("Value")]
        double this[[System.Runtime.InteropServices.In()] int Value] {
            // The indexer takes an integer key and yields a double. IndexerName makes it appear as
            // a member called Value rather than Item. Get and set share DispId 5, so late-bound
            // callers read and write it as one parameterized property.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(5)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(5)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Gets or sets the year of economics of the escalation
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(6)]
        int YearOfEconomics {
            // An integer year with both getter and setter. Escalations.New can set the same
            // setting at creation time through its yearEconomics argument.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(6)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(6)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
    }
    
    /// <summary>
    /// Escalations interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("C1C4F138-A9BA-4139-995E-10C2F89F64C3")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface Escalations : System.Collections.IEnumerable  
    {
        
        /// <summary>
        /// Positional access through DispId 0, the default member for late-bound callers. No Count
        /// is declared, so callers find the end by enumerating.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(0)]
        Escalation this[[System.Runtime.InteropServices.In()] int Index] {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(0)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }
        
        /// <summary>
        /// Standard COM enumerator with the IEnumVARIANT-to-IEnumerator marshaler; foreach over
        /// Escalations binds here because of the new modifier.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(-4)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshal" +
            "ers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();
        
        /// <summary>
        /// Creates and returns an Escalation. Country is optional and is null when omitted.
        /// yearEconomics and startFiscalYear are objects marshaled as VARIANTs, so a caller may
        /// omit them, in which case C# passes Type.Missing, or pass an integer matching the
        /// YearOfEconomics and StartOfFiscalYear properties.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        Escalation New([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)] Country Country, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object yearEconomics, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object startFiscalYear);

        /// <summary>
        /// Declared without DispId or marshaling attributes, so the name uses the default string
        /// marshaling. Its vtable slot follows New, which is why it must stay last.
        /// </summary>
        Escalation ItemByName(string name);
    }
    
    /// <summary>
    /// GlobalEscalation interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("CD88153F-597C-45F0-9258-ED15A9629598")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface GlobalEscalation
    {
        
        /// <summary>
        /// GlobalEscalation exposes only its name. An instance is obtained from
        /// GlobalEscalations.ItemByName and can be handed to NewProject.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        string Name {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(2)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(2)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
    }
    
    /// <summary>
    /// GlobalEscalations interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("A62F756C-1708-4EE8-BCFE-4ACF93607E89")]
    [System.Reflection.DefaultMemberAttribute("Item")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface GlobalEscalations : System.Collections.IEnumerable  
    {
        
        /// <summary>
        /// Lets foreach walk the global escalations through the standard COM enumerator id. This
        /// and ItemByName are the only ways to reach items here.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(-4)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshal" +
            "ers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();

        /// <summary>
        /// Looks up a global escalation by name. Its result can feed the optional GlobalEscalation
        /// parameter of IApplication.NewProject.
        /// </summary>
        GlobalEscalation ItemByName(string name);
    }
    
    /// <summary>
    /// GridOptions interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("51C08E87-5A2D-478E-9856-846FDDDC1576")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface GridOptions
    {
        
        /// <summary>
        /// Sets one named feature to a string value, both marshaled as BSTRs. Options are built
        /// this way after NewGridOptions and before the object is passed to GetDataSet or SetGrid.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void SetFeatureValue([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string featureName, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Value);

        /// <summary>
        /// Counterpart of SetFeatureValue for features that take several values. The value is a
        /// plain object, so the list's type is not checked on the managed side.
        /// </summary>
        void SetFeatureList(string featureName, object Value);
    }
    
    /// <summary>
    /// IApplication interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("0C1BC4FC-02B6-4BB9-87C0-B1C2124E8FC7")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface IApplication
    {
        
        /// <summary>
        /// The application root's properties each hand out a collection or service object.
        /// Declaration order fixes their vtable slots, while the non-sequential DispIds (2, 9, 10,
        /// 13) only affect late-bound dispatch.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        Connections Connections {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(2)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }
        
        /// <summary>
        /// Returns the GlobalEscalations collection, whose items are the values NewProject accepts
        /// for its GlobalEscalation argument.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(9)]
        GlobalEscalations GlobalEscalations {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(9)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }
        
        /// <summary>
        /// Returns the Countries collection, the source of the Country values taken by NewProject,
        /// Escalations.New and Escalation.Country.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(10)]
        Countries Countries {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(10)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }
        
        /// <summary>
        /// Returns the definitions collection, searchable by display name or internal name through
        /// CostObjectDefinitions.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(13)]
        CostObjectDefinitions CostObjectDefinitions {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(13)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }
        
        /// <summary>
        /// Creates a project from a BSTR name. Country and GlobalEscalation are optional interfaces
        /// that default to null. connString is a VARIANT object that gets Type.Missing when left
        /// out. PPPYear is an optional int, which is passed as 0 when the caller omits it.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(20)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        Project NewProject([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)] Country Country, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)] GlobalEscalation GlobalEscalation, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object connString, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] int PPPYear);
        
        /// <summary>
        /// Opens a project from a file path. OwnerName and connString are optional VARIANT objects,
        /// so an omitted argument is sent as Type.Missing rather than as an empty string.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(21)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        Project OpenProject([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string filePath, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object OwnerName, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object connString);
        
        /// <summary>
        /// Starts the grid export path by returning a GridOptions for the named grid type. The
        /// caller configures it with SetFeatureValue or SetFeatureList before using it.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(25)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        GridOptions NewGridOptions([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string GridType);
        
        /// <summary>
        /// Takes a GridOptions and returns nothing, so any effect can only show up on the passed
        /// object or inside the application.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(26)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void GetGridOptions([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)] GridOptions GridOptions);
        
        /// <summary>
        /// Turns a configured GridOptions into a DataSet. Grids are then read with GetGrid,
        /// GetRowDescriptor and GetColumnDescriptor, using indices below GetDataGridCount.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(27)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        DataSet GetDataSet([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)] GridOptions GridOptions);
        
        /// <summary>
        /// Closes the application. Objects obtained earlier through this interface are COM
        /// references, and the interface does not say whether they remain usable afterwards.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(28)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void CloseApplication();

        /// <summary>
        /// Takes the connection as a plain object and returns a Session. It has no marshaling
        /// attributes and sits after CloseApplication in vtable order.
        /// </summary>
        Session Login(object connection);

        /// <summary>
        /// Read-only ActivityTypes with default marshaling. It is the last declared member, so new
        /// members belong after it to keep existing vtable slots in place.
        /// </summary>
        ActivityTypes ActivityTypes { get; }
    }
    
    /// <summary>
    /// IWords interface for TruePlanning API 16.2.0.0
    /// </summary>
    [System.Reflection.DefaultMemberAttribute("Item")]
    [System.Runtime.InteropServices.GuidAttribute("52094909-8302-4F7B-AB98-3B84D104015E")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface IWords : System.Collections.IEnumerable  
    {
        /// <summary>
        /// The only member beyond IEnumerable, exposed through DispId 1 instead of a standard id.
        /// Items are read by enumerating the collection.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        int Count {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(1)]
            get;
        }
    }
    
    /// <summary>
    /// Input interface for TruePlanning API 016.2.0.0
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("8F5C752D-ABA2-4594-A8A8-062AE2F3F90F")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface Input
    {
        /// <summary>
        /// Gets the name of the input
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        string Name {
            // Read-only name of the input, marshaled from a BSTR. The separate Id property below
            // is the other identifier on the same input.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(2)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
        }
        
        /// <summary>
        /// Gets and sets the note for the input
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        string Note {
            // Free-text note on the input, read and written as a BSTR under one DispId.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(3)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(3)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Gets and sets the value for the input.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(7)]
        dynamic Value {
            // Read as a VARIANT and exposed as dynamic, so the C# type of the value depends on
            // what COM returns, and member access on it is resolved at run time. A cast to the
            // expected type before arithmetic avoids runtime binder exceptions.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(7)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
            get;
            // The setter marshals whatever is assigned into a VARIANT. No type check happens on
            // the managed side, so a mismatched value is only rejected, if at all, by the COM
            // object.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(7)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
            set;
        }
        
        /// <summary>
        /// Gets and sets the unit for the input.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(8)]
        string Unit {
            // Unit of the input as a BSTR. The choices offered for it are listed in UnitList.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(8)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(8)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Gets and sets wether the input is inherited 
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(9)]
        bool IsInherited {
            // Both readable and writable. IsInheritanceAvailable below is a separate read-only
            // flag for the same input.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(9)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(9)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Gets the spread distribution for the input.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(13)]
        string SpreadDistribution {
            // Read-only string describing the spread distribution, marshaled from a BSTR.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(13)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
        }
        
        /// <summary>
        /// Gets wether the input is inheritanced available.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(15)]
        bool IsInheritanceAvailable {
            // Read-only flag reported by COM. The interface does not enforce any link between it
            // and writes to IsInherited.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(15)]
            get;
        }
        
        /// <summary>
        /// Gets the list of units available for the input.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(16)]
        Words UnitList {
            // Returns the available units as a Words collection, marshaled as a COM interface
            // pointer.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(16)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }
        
        /// <summary>
        /// Gets and sets the economics year.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(18)]
        System.DateTime EconomicBaseYear {
            // Exposed as a DateTime, which interop marshals to and from a COM DATE, even though
            // the summary describes it as a year.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(18)]
            get;
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(18)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Gets the input definition
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(21)]
        InputDefinition Definition {
            // Returns the InputDefinition behind this input as a COM interface pointer. It is
            // read-only, so the definition cannot be swapped out from here.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(21)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }
        
        /// <summary>
        /// Gets the calculators for the input
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(29)]
        calculators calculators {
            // Returns the input's calculators collection. Its DispId 29 is declared before
            // DefaultValue's 26, which matters only for vtable order, not dispatch.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(29)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }
        
        /// <summary>
        /// Gets the input's default value.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(26)]
        dynamic DefaultValue {
            // Read-only VARIANT surfaced as dynamic, like Value, so its runtime type follows the
            // input and can differ from call to call.
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [System.Runtime.InteropServices.DispIdAttribute(26)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
            get;
        }

        /// <summary>
        /// Read-only Selections with no COM attributes. Its vtable slot comes from its position
        /// after DefaultValue.
        /// </summary>
        Selections Selections { get; }

        /// <summary>
        /// Read-only string id with default marshaling. As the last member, it marks the point
        /// where new members can be appended without shifting existing slots.
        /// </summary>
        string Id { get; }
    }
}
