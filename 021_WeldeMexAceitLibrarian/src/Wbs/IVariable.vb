Option Strict On

Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Namespace Wbs
''' <summary>
''' Dual COM interface for a variable. It holds a name, a description, a definition keyword, custom
''' fields keyed by FieldIdEnum, and a modified flag.
''' </summary>
<Guid("B4BB569C-873E-403B-AD30-1423DC2A4150"), _
	ComVisible(True), _
	InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface IVariable

    ReadOnly Property Library() As Library

    Property Name() As String

    Property Description() As String

    Property DefinitionKeyword() As String

    Property Field(ByVal FieldId As FieldIdEnum) As String

    ReadOnly Property IsModified() As Boolean

End Interface

<ComVisible(True), _
	Guid("B44472E7-D3D2-4DDB-933E-3D0EEAF5F3D4"), _
	InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface IVariableCollection

    ''' <value>The Variable object that represents the variable of interest within the collection.</value>
		''' 
		''' <parm Name="Index">An integer providing position of interest within the collection. 
    ''' This must be a value of 0 through the number of variables minus 1. Position 0
		''' is the lower bound of all collections. 
		''' </parm>
		''' This is the default property for the collection. Thus, for example oLibrary.Variables.Item(2)
    ''' could be used to represent the third variable in the collection named oLibrary.Variables,
		''' and this could be interpreted as foolows: 
		''' <example> oLibrary.Variables.Item(2)</example>
		''' Since Item is the defauilt property for this collection, one could also omit the reference to 
		''' Item and use only the following to represent the same variable.
		''' <example> oLibrary.Variables(2)</example>
		''' 
    ReadOnly Property Item(ByVal Index As Integer) As Variable

    ReadOnly Property Count() As Integer

    ''' <summary>
    ''' Looks a variable up by name, as an alternative to positional Item.
    ''' </summary>
    Function Find(ByVal VariableName As String) As Variable

End Interface
End Namespace
