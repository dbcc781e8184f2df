' Shows an exception to the user in a form chosen by its type and severity. Display first unwraps
' one reflection-invocation wrapper, then walks inner exceptions past blank messages, putting each
' inner stack trace in front of the trace collected so far. GetProperSource reads that trace to
' name the code where the error arose, and this name feeds the title and the summary text. Logged
' and detailed user exceptions get their own forms, and a user cancel with no message shows
' nothing. Everything else is shown by severity: unexpected errors, including every exception of
' no recognised type, get a diagnostic form, and the other severities get a message box.
Option Compare Text

Imports System.Reflection
Imports WeldeMex.Aceit.Licenser
Imports System.Collections.Generic

Namespace Exceptions
    Public Class Exception
        ''' <summary>
        ''' Shared fallback title, offered to AutoSelect after the caller's title and before the
        ''' derived source name.
        ''' </summary>
        Public Shared DefaultTitle As String = Nothing

        ''' <summary>
        ''' Passes no caller title, so only DefaultTitle and the source name are offered for the
        ''' title.
        ''' </summary>
        Shared Sub Display(ByVal ex As System.Exception)
            Display(ex, Nothing)
        End Sub

        ''' <summary>
        ''' A Nothing exception shows nothing.
        ''' </summary>
        Public Shared Sub Display(ByVal ex As System.Exception, ByVal callerTitle As String)
            If ex Is Nothing Then Return

            Dim source As String
            Dim message As String
            Dim severity As ErrorSeverityEnum
            Dim title As String

            ' Get Inner-Most Exception with a usable message and compile StackTrace
            Dim trace As String = ex.StackTrace

            ' A reflection call wraps the real error, so one level is unwrapped. The inner trace is
            ' put in front of the wrapper's.
            If TypeOf ex Is TargetInvocationException Then
                ex = ex.InnerException
                If ex.StackTrace IsNot Nothing AndAlso ex.StackTrace.Length > 0 Then
                    If trace IsNot Nothing AndAlso trace.Length > 0 Then
                        trace = ex.StackTrace + vbNewLine + trace
                    Else
                        trace = ex.StackTrace
                    End If
                End If
            End If

            ' Walks down until it finds a message with visible text or runs out of inner
            ' exceptions, so if every message is blank the innermost exception is shown. For
            ' example, an outer exception with a blank message and trace B, wrapping an inner one
            ' with a message and trace A, yields trace A, a new line, then B, innermost first.
            Do While ex.Message Is Nothing OrElse ex.Message.Trim.Length = 0
                If ex.InnerException Is Nothing Then
                    Exit Do
                Else
                    ex = ex.InnerException
                    If trace IsNot Nothing AndAlso trace.Length > 0 Then
                        If ex.StackTrace IsNot Nothing AndAlso ex.StackTrace.Length > 0 Then
                            trace = ex.StackTrace + vbNewLine + trace
                        End If
                    Else
                        trace = ex.StackTrace
                    End If
                End If
            Loop

            ' The source of the Exception is the Application in which the Exception occured.
            source = GetProperSource(trace, callerTitle)

            ' Put together a potential error title.
            title = AutoSelect(callerTitle, DefaultTitle, source)

            ' Start with Exceptions default message
            message = ex.Message

            ' Change message, severity and title based on the type of exception being thrown.
            If TypeOf ex Is UserException Then
                Dim guideEx As UserException = CType(ex, UserException)
                ' User exceptions supply their own severity, which picks the display in the Select
                ' below unless a special form returns first.
                severity = guideEx.Severity

                ' The User Exceptions title overrides all other titles
                title = AutoSelect(guideEx.Title, title)

                ' A logged exception with no log entries falls through to the severity-based
                ' display, like any other user exception.
                If TypeOf guideEx Is LoggedException Then
                    Dim guidelibEx As LoggedException = CType(guideEx, LoggedException)

                    If guidelibEx.LogEntryCount > 0 Then
                        ' ShowDialog blocks until the form closes. A form shown modally is not
                        ' disposed when it closes, hence the explicit Dispose.
                        Dim errorLog As New ErrorLogForm(guidelibEx)
                        errorLog.ShowDialog()
                        errorLog.Dispose()
                        Exit Sub
                    End If
                ElseIf TypeOf guideEx Is DetailedException Then
                    Dim detailEx As DetailedException = CType(guideEx, DetailedException)

                    ' Each detail becomes one line of the form's detail text, under the exception
                    ' message. With no details, the severity-based display is used instead.
                    If detailEx.Details.Count > 0 Then
                        Dim errorTrace As New ErrorTraceForm(message, String.Join(vbNewLine, detailEx.Details), title, severity)
                        errorTrace.ShowDialog()
                        errorTrace.Dispose()
                        Exit Sub
                    End If
                ElseIf TypeOf guideEx Is UserCanceledException Then
                    ' A canceled operation without a message is not displayed.
                    If message Is Nothing Then
                        Exit Sub
                    ElseIf message.Length = 0 Then
                        Exit Sub
                    End If
                End If
            ElseIf TypeOf ex Is LicenserException Then
                ' Licensing errors always get a critical message box, whatever their message.
                severity = ErrorSeverityEnum.Critical
            Else
                ' Any exception that is neither a user exception nor a licensing exception is
                ' treated as unexpected and gets the diagnostic form.
                severity = ErrorSeverityEnum.Unexpected
            End If

            ' Only four severities have a case, so a value matching none of them shows nothing.
            Select Case severity
                Case ErrorSeverityEnum.Unexpected
                    ' The diagnostic text is built as the original message, then an OS line with
                    ' version, service pack and 32- or 64-bit, then an optional host line and the
                    ' collected trace.
                    message += vbNewLine & vbNewLine & String.Format("OS: {0} {1} ({2}-bit)", Runtime.GetOSVersion, System.Environment.OSVersion.ServicePack, Math.IIf(Runtime.Is64BitOperatingSystem, 64, 32))
                    ' In Visual Basic, a Nothing string compares equal to String.Empty, so neither
                    ' a Nothing host nor an empty host adds a line.
                    If Environment.Application.AddInHost <> String.Empty Then
                        message += vbNewLine & "Host: " & Environment.Application.AddInHost
                    End If
                    If trace IsNot Nothing AndAlso trace.Length > 0 Then
                        message += vbNewLine + vbNewLine + "Stack Trace:" + vbNewLine + trace
                    End If
                    ' The summary names the derived source. A Nothing source concatenates as empty
                    ' text, so the sentence then starts with its fixed wording. The diagnostic
                    ' text built above becomes the form's copyable detail.
                    Dim custMessage As String = source + " has encountered an unexpected problem. Please send an email to support@helpdesk.example describing what you were doing when the issue occurred. Use the ""Copy"" button below to copy details into the email."
                    Dim errorTrace As New ErrorTraceForm(custMessage, message, title, ErrorSeverityEnum.Unexpected)
                    errorTrace.ShowDialog()
                    errorTrace.Dispose()
                Case ErrorSeverityEnum.Critical
                    MsgBox(message, MsgBoxStyle.Critical, title)
                Case ErrorSeverityEnum.Warning
                    MsgBox(message, MsgBoxStyle.Exclamation, title)
                Case ErrorSeverityEnum.Information
                    MsgBox(message, MsgBoxStyle.Information, title)
            End Select
        End Sub

        ''' <summary>
        ''' Returns the source for the first trace line outside System namespaces, reading from the
        ''' top, which is the innermost exception's throw point. A trace made only of System frames
        ''' leaves the loop, and the function returns Nothing, its default value.
        ''' </summary>
        Private Shared Function GetProperSource(ByVal stackTrace As String, ByVal callerTitle As String) As String
            ' Take the first, real line of Stack Trace that is not from a system or WeldeMex DLL.
            ' Only permit Errors from the Aceit class libraries to default to the Applications Title.
            If stackTrace IsNot Nothing Then
                ' The split is on line feeds only, so each piece may still end in a carriage
                ' return.
                Dim stackFunctions As New List(Of String)(stackTrace.Split(vbLf))
                Dim stackFunction As String
                Dim stackFunctionTrimmed As String
                For Each stackFunction In stackFunctions
                    ' Trim any "at " from the Start of the Trace and trim everything after the parameter declaration.
                    stackFunctionTrimmed = TrimFromFirst(TrimPrefix(stackFunction, "   at "), "(")
                    ' An Office interop frame is named by the segment after the interop prefix.
                    ' For example, a frame in Microsoft.Office.Interop.Excel.Range gives Excel.
                    If StartsWith(stackFunctionTrimmed, "Microsoft.Office.Interop.") Then
                        Return ParseFunctionSource(stackFunctionTrimmed, "Microsoft.Office.Interop.")
                    ElseIf StartsWith(stackFunctionTrimmed, "WeldeMex.Aceit.") Then
                        Return AutoSelect(callerTitle, Environment.Application.Title, "ACEIT")
                    ElseIf StartsWith(stackFunctionTrimmed, "WeldeMex.") Then
                        Return AutoSelect(callerTitle, Environment.Application.Title, ParseFunctionSource(stackFunctionTrimmed, "WeldeMex."))
                    ElseIf StartsWith(stackFunctionTrimmed, "System.") Then
                        ' Framework frames are skipped so that the source is the first frame from
                        ' non-framework code.
                        Continue For
                    Else
                        ' A frame in any other namespace is reported by its first namespace
                        ' segment.
                        Return ParseFunctionSource(stackFunctionTrimmed, Nothing)
                    End If
                Next
            Else
                ' With no trace there is no source, and the summary sentence then starts without a
                ' name.
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Cuts the given prefix and keeps the text up to the next dot, which is the first
        ''' namespace segment after that prefix.
        ''' </summary>
        Private Shared Function ParseFunctionSource(ByVal stackFunction As String, ByVal [namespace] As String) As String
            Return TrimFromFirst(TrimPrefix(stackFunction, [namespace]), ".")
        End Function
    End Class
End Namespace
