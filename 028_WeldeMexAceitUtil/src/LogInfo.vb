' Tracks one log file by path (Name), an optional cached copy of its contents (Text), and a State
' recording whether it was last found missing, present or read. Assigning State carries out the
' matching action: Read loads the file, NotFound deletes it, and Exists drops the cached text and
' checks the file again. The shared helpers read or delete files and give empty results or False
' instead of throwing. Write copies the contents into a Log as a titled block between dashed
' rules.
Option Compare Text

Public Class LogInfo
#Region "Constructors"
  Public Sub New(ByVal name As String)
    Me.Name = name
  End Sub
  ''' <summary>
  ''' Name is set first because the State setter acts on that file, so passing NotFound deletes it
  ''' and passing Read loads it.
  ''' </summary>
  Public Sub New(ByVal name As String, ByVal state As StateEnum)
    Me.Name = name
    Me.State = state
  End Sub
  Public Sub New(ByVal name As String, ByVal text As String)
    Me.Name = name
    Me.Text = text
    ' Non-empty text means Read; otherwise the state comes from whether the file exists.
    mState = Generics.IIf(Me.HasText, StateEnum.Read, Generics.IIf(Me.Exists, StateEnum.Exists, StateEnum.NotFound))
  End Sub
#End Region

#Region "Static Methods"
  Public Shared Function ReadLines(ByVal logFile As String) As String()
    Try
      ' A missing or unreadable file gives an empty array, never Nothing.
      If System.IO.File.Exists(logFile) Then Return System.IO.File.ReadAllLines(logFile)
    Catch ex As Exception
      '' Do Nothing
    End Try

    Return New String() {}
  End Function

  Public Shared Function [Read](ByVal logFile As String) As String
    Try
      If System.IO.File.Exists(logFile) Then Return System.IO.File.ReadAllText(logFile)
    Catch ex As Exception
      '' Do Nothing
    End Try

    Return Nothing
  End Function

  Public Shared Function Delete(ByVal ParamArray logFiles() As String) As Boolean
    Dim fail As Boolean = False
    For Each logFile As String In logFiles
      Try
        If System.IO.File.Exists(logFile) Then System.IO.File.Delete(logFile)
        ' Checks again after deleting so a file that is still there counts as a failure; one
        ' failure makes the result False, but the loop still tries the remaining files.
        If System.IO.File.Exists(logFile) Then fail = True
      Catch ex As Exception
        fail = True
      End Try
    Next logFile

    Return Not fail
  End Function

  Public Shared Sub Delete(ByVal ParamArray logs() As LogInfo)
    For Each log As LogInfo In logs
      log.Delete()
    Next
  End Sub

  Public Shared Sub Write(ByVal log As Log, ByVal logFile As String)
    ' The new instance checks that the file exists, and its Write reads the file before logging
    ' it.
    With New LogInfo(logFile)
      .Write(log)
    End With
  End Sub

  Public Shared Sub Write(ByVal log As Log, ByVal title As String, ByVal text As String)
    ' Under Option Compare Text, Nothing equals String.Empty, so missing text writes nothing at
    ' all.
    If text <> String.Empty Then
      log.Append(String.Empty)
      log.Append(String.Empty)
      log.Append(title)
      log.Append("----------------------------------")
      log.Append(text)
      log.Append("----------------------------------")
    End If
  End Sub
#End Region

#Region "Members"
  Private mName As String
  Private mText As String
  Private mState As StateEnum = StateEnum.Unknown
#End Region

#Region "Properties"
  Public Property Name() As String
    Get
      Return mName
    End Get
    Set(ByVal value As String)
      mName = value
      mText = Nothing
      ' Pointing at another file discards the cached text and checks again whether the file
      ' exists.
      mState = Generics.IIf(Me.Exists, StateEnum.Exists, StateEnum.NotFound)
    End Set
  End Property

  Public Property Text() As String
    Get
      Return mText
    End Get
    Set(ByVal value As String)
      mText = value
      ' Setting empty or Nothing text leaves the earlier state as it was.
      mState = Generics.IIf(Me.HasText, StateEnum.Read, mState)
    End Set
  End Property

  Public Property State() As StateEnum
    Get
      Return mState
    End Get
    Set(ByVal value As StateEnum)
      ' Values outside the enum fall back to Unknown instead of being stored.
      If value = StateEnum.Unknown OrElse Not System.Enum.IsDefined(GetType(StateEnum), value) Then
        mState = StateEnum.Unknown
      ElseIf value = StateEnum.Read Then
        mState = Generics.IIf(Me.Read(), StateEnum.Read, Generics.IIf(Me.Exists, StateEnum.Exists, StateEnum.NotFound))
      ElseIf value = StateEnum.NotFound Then
        mState = Generics.IIf(Me.Delete(), StateEnum.NotFound, StateEnum.Exists)
      ElseIf value = StateEnum.Exists Then
        If mState = StateEnum.Read Then Text = Nothing
        mState = Generics.IIf(Me.Exists, StateEnum.Exists, StateEnum.NotFound)
      End If
    End Set
  End Property

  Public ReadOnly Property HasText() As Boolean
    Get
      ' Under Option Compare Text both Nothing and "" count as no text.
      Return mText <> String.Empty
    End Get
  End Property

  Public ReadOnly Property Exists() As Boolean
    Get
      Return System.IO.File.Exists(mName)
    End Get
  End Property
#End Region

#Region "Public Methods"
  ''' <summary>
  ''' Negative indexes count from the end, so with 5 lines index -2 gives lines(3). An out-of-range
  ''' index returns Nothing.
  ''' </summary>
  Public Function GetLine(ByVal index As Integer) As String
    Dim lines As String() = LogInfo.ReadLines(mName)
    If lines IsNot Nothing Then
      Dim defaultValue As String = Nothing
      If index >= 0 AndAlso index < lines.Length Then
        Return lines(index)
      ElseIf index < 0 AndAlso (lines.Length + index) >= 0 Then
        Return lines(lines.Length + index)
      ElseIf defaultValue <> String.Empty Then
        Return defaultValue
      End If
    End If
  End Function

  Public Function Read() As Boolean
    ' An empty or missing file leaves the state as it was, because the Text setter moves to Read
    ' only when the text is non-empty.
    Me.Text = LogInfo.Read(mName)
    Return HasText
  End Function

  Public Function Delete() As Boolean
    mText = Nothing
    ' Calls the shared Delete with this single path.
    mState = Generics.IIf(Delete(mName), StateEnum.NotFound, StateEnum.Exists)
    Return mState = StateEnum.NotFound
  End Function

  Public Sub Write(ByVal log As Log)
    ' Uses cached text first and reads the file only when none is held; the path serves as the
    ' block title.
    If HasText OrElse (Me.Exists AndAlso Me.Read()) Then LogInfo.Write(log, mName, mText)
  End Sub

  Public Overloads Function Clone() As LogInfo
    Return Clone(StateEnum.Unknown)
  End Function

  Public Overloads Function Clone(ByVal state As StateEnum) As LogInfo
    ' Unknown, or Read when text is already held, copies name and text without touching the file.
    ' Any other state goes through the constructor, so Clone(NotFound) deletes the file.
    If state = StateEnum.Unknown OrElse (state = StateEnum.Read AndAlso Me.HasText) Then
      Return New LogInfo(mName, mText)
    Else
      Return New LogInfo(mName, state)
    End If
  End Function
#End Region

#Region "Enumerations"
  Public Enum StateEnum
    NotFound = -1
    Unknown = 0
    Exists = 1
    Read = 2
  End Enum
#End Region
End Class
