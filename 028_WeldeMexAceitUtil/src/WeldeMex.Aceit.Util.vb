''' <summary>
''' Holds the root namespace name as a single shared string.
''' </summary>
Friend Module Globals
    Friend RootNamespace As String = "WeldeMex.Aceit.Util"
End Module
