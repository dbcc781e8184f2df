Imports WeldeMex.Aceit.Util.Exceptions

''' <summary>
''' An error meant for the user: Exceptions.Exception.Display shows its message as written, with its
''' severity and, when set, its title.
''' </summary>
Public Class UserException
    Inherits System.Exception

    Public Sub New(ByVal message As String)
        Me.New(message, ErrorSeverityEnum.Critical)
    End Sub

    Public Sub New(ByVal message As String, ByVal severity As ErrorSeverityEnum)
        MyBase.New(message)
        Me.Severity = severity
    End Sub

    Public Property Severity As ErrorSeverityEnum

    Public Property Title As String
End Class

''' <summary>A user error with detail lines, shown in the error trace window.</summary>
Public Class DetailedException
    Inherits UserException

    Public Sub New(ByVal message As String, ByVal ParamArray details() As String)
        MyBase.New(message)
        Me.Details.AddRange(details)
    End Sub

    Public ReadOnly Property Details As New List(Of String)
End Class

''' <summary>The user canceled the operation; shown only when it carries a message.</summary>
Public Class UserCanceledException
    Inherits UserException

    Public Sub New()
        MyBase.New(String.Empty, ErrorSeverityEnum.Information)
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message, ErrorSeverityEnum.Information)
    End Sub
End Class

''' <summary>Passes a caught exception on with its message, keeping it as the inner exception.</summary>
Public Class RethrownException
    Inherits System.Exception

    Public Sub New(ByVal inner As System.Exception)
        MyBase.New(inner.Message, inner)
    End Sub
End Class

''' <summary>
''' A user error that gathers a log of entries, each with the exception behind it if any; shown in
''' the error log window.
''' </summary>
Public Class LoggedException
    Inherits UserException

    Private ReadOnly mEntries As New List(Of String)
    Private ReadOnly mInnerExceptions As New List(Of System.Exception)

    Public Sub New(ByVal message As String, ByVal severity As ErrorSeverityEnum)
        MyBase.New(message, severity)
    End Sub

    Public Sub AddLogEntry(ByVal entry As String, Optional ByVal inner As System.Exception = Nothing)
        mEntries.Add(entry)
        mInnerExceptions.Add(inner)
    End Sub

    Public ReadOnly Property LogEntryCount As Integer
        Get
            Return mEntries.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As String
        Get
            Return mEntries(index)
        End Get
    End Property

    Public Overloads ReadOnly Property InnerException(ByVal index As Integer) As System.Exception
        Get
            Return mInnerExceptions(index)
        End Get
    End Property

    Public ReadOnly Property HasInnerExceptions As Boolean
        Get
            Return mInnerExceptions.Exists(Function(inner) inner IsNot Nothing)
        End Get
    End Property
End Class

Namespace Environment
    ''' <summary>An error in the program's environment: registry, keystones, folders.</summary>
    Public Class EnvironmentException
        Inherits UserException

        Public Sub New(ByVal message As String, Optional ByVal severity As ErrorSeverityEnum = ErrorSeverityEnum.Critical)
            MyBase.New(message, severity)
        End Sub
    End Class
End Namespace

Namespace Collections
    ''' <summary>A key that a collection does not hold; index is where the search ended.</summary>
    Public Class KeyNotFoundException
        Inherits System.Collections.Generic.KeyNotFoundException

        Public Sub New(ByVal paramName As String, ByVal key As Object, ByVal index As Integer)
            MyBase.New(String.Format("The {0} '{1}' was not found.", paramName, key))
        End Sub
    End Class
End Namespace
