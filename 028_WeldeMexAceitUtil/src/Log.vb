' Collects messages with four spaces per indent level into List and, depending on Mode, also shows
' each one in a message box, writes it to the console or appends it to a file. In Debug mode
' messages are only kept in List, and None turns every Append into a no-op. When string formatting
' fails, the exception text is logged in place of the message instead of being thrown.
Option Compare Text

Imports System, System.Collections.Generic, System.IO

Public Class Log
  Public Enum ModeEnum
    None = -1
    Debug = 0
    MsgBox = 1
    Console = 2
    File = 3
    List = 4
  End Enum

  Public Property Mode As ModeEnum = ModeEnum.Debug
  Public Property LogName As String = Nothing
  Public Property LogPath As String = Nothing
  Public Property IndentLevel As Integer = 0
  ''' <summary>
  ''' Every logged line is added here in every mode except None, and nothing removes entries.
  ''' </summary>
  Public Property List As Generic.List(Of String) = New Generic.List(Of String)

  Public Sub New()
    Me.New(ModeEnum.Debug)
  End Sub
  Public Sub New(mode As ModeEnum)
    ' Defaults the folder to the desktop; LogName stays Nothing, so File mode writes nothing until
    ' a name is set.
    Me.New(mode, System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop))
  End Sub
  Public Sub New(mode As ModeEnum, path As String)
    Me.Mode = mode
    Me.LogPath = path
  End Sub
  Public Sub New(path As String, name As String)
    Me.New(Log.ModeEnum.File, path)
    Me.LogName = name
  End Sub
  ''' <summary>
  ''' Gives Nothing unless Mode is File and LogName is set. Under Option Compare Text, Nothing compares equal to
  ''' String.Empty, so the file append is skipped.
  ''' </summary>
  Public ReadOnly Property LogFile As String
    Get
      If Me.Mode = ModeEnum.File AndAlso Me.LogName IsNot Nothing Then Return Path.Combine(Me.LogPath, Me.LogName)
    End Get
  End Property

  Public Sub Indent()
    Me.IndentLevel += 1
  End Sub
  Public Sub Unindent()
    ' Stops at zero so extra Unindent calls cannot make the indent negative.
    If Me.IndentLevel > 0 Then Me.IndentLevel -= 1
  End Sub
  Public Sub AppendIndented(format As String, ByVal ParamArray args As Object())
    If Me.Mode = ModeEnum.None Then Exit Sub

    Try
      ' The Finally below undoes this Indent, so one call shifts only its own line by one extra
      ' level.
      Me.Indent()
      Me.Append(format, args)
    Catch ex As Exception
      '' Do Nothing
    Finally
      Me.Unindent()
    End Try
  End Sub
  Public Sub Append(format As String, ByVal ParamArray args As Object())
    If Me.Mode = ModeEnum.None Then Exit Sub

    Try
      ' A bad placeholder or too few arguments makes String.Format throw; the exception text is
      ' then logged without indentation in place of the message.
      Me.Append(String.Format(format, args))
    Catch ex As Exception
      Me.List.Add(ex.ToString)

      If Me.Mode = ModeEnum.MsgBox Then
        MsgBox(ex.ToString)

      ElseIf Me.Mode = ModeEnum.Debug Then
        '' Do Nothing

      ElseIf Me.Mode = ModeEnum.Console Then
        Console.WriteLine(ex.ToString)

      ElseIf Me.Mode = ModeEnum.File Then
        ' Failures writing the file are ignored, so logging a formatting error never throws.
        Try
          Dim file As String = Me.LogFile
          If file <> String.Empty Then System.IO.File.AppendAllText(file, ex.ToString + vbNewLine)
        Catch e As Exception
          '' Do nothing
        End Try
      End If
    End Try
  End Sub
  Public Sub Append(text As String)
    If Me.Mode = ModeEnum.None Then Exit Sub

    ' With IndentLevel 2 the line gets eight leading spaces.
    Dim s As String = New String(" "c, Me.IndentLevel * 4) + text
    Me.List.Add(s)

    If Me.Mode = ModeEnum.MsgBox Then
      ' The message box shows the text without its indentation.
      MsgBox(text)

    ElseIf Me.Mode = ModeEnum.Debug Then
      '' Do Nothing

    ElseIf Me.Mode = ModeEnum.Console Then
      Console.WriteLine(s)

    ElseIf Me.Mode = ModeEnum.File Then
      Dim file As String = Me.LogFile
      If file <> String.Empty Then System.IO.File.AppendAllText(file, s + vbNewLine)
    End If
  End Sub
End Class
