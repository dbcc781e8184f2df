Option Compare Text
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

'------------------------------------------------------------------------
'   Id       : UTIL_RUNTIME
'   Purpose  : A collection of application utility functions.
'------------------------------------------------------------------------
Public Class Runtime

    Public Sub New()
    End Sub

    Public Shared ReadOnly Property Is64BitProcess() As Boolean
        Get
            ' IntPtr is 8 bytes only in a 64-bit process.
            Return IntPtr.Size = 8
        End Get
    End Property

    Public Shared ReadOnly Property Is64BitOperatingSystem() As Boolean
        Get
            ' A 64-bit process proves a 64-bit OS, so the environment variables are read only
            ' for 32-bit processes.
            If Not Is64BitProcess AndAlso Not String.Concat(System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE"), System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432")).Contains("64") Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    '------------------------------------------------------------------------
    '   Id       : UTIL_RUNTIME_001
    '   Purpose  : Gets a value indicating whether this application instance
    '              is already running on the local system.
    '------------------------------------------------------------------------
    Public Shared Function IsAlreadyRunning() As Boolean

        ' Matches by process name alone, so any local process with the same executable name
        ' counts. The current process is included, hence more than 1.
        Dim processName As String = System.Diagnostics.Process.GetCurrentProcess().ProcessName

        Dim processCount As Integer = System.Diagnostics.Process.GetProcessesByName(processName).Length
        Return processCount > 1

    End Function

    '------------------------------------------------------------------------
    '   Id       : UTIL_RUNTIME_002
    '   Purpose  : Gets the calling method.
    '------------------------------------------------------------------------
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Shared Function GetCallingMethod() As System.Reflection.MethodBase

        ' get calling method name 
        Dim frame = 2

        Dim stackIndex As Integer
        Dim myFrame As StackFrame
        For stackIndex = 0 To frame
            myFrame = New StackFrame(stackIndex)
        Next

        Dim stackFrame As New StackFrame(frame)

        Return stackFrame.GetMethod()
    End Function

    '------------------------------------------------------------------------
    '   Id       : UTIL_RUNTIME_003
    '   Purpose  : Gets the executing method.
    '------------------------------------------------------------------------
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Shared Function GetExecutingMethod() As System.Reflection.MethodBase

        ' get executing method name 
        Dim frame = 1

        Dim stackIndex As Integer
        Dim myFrame As StackFrame
        For stackIndex = 0 To frame
            myFrame = New StackFrame(stackIndex)
        Next

        Dim stackFrame As New StackFrame(frame)

        Return stackFrame.GetMethod()
    End Function

    '------------------------------------------------------------------------
    '   Id       : UTIL_RUNTIME_004
    '   Purpose  : Gets the method that is generally considered to be the
    '              the entry point of the application.
    '------------------------------------------------------------------------
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Shared Function GetEntryMethod(ByVal includeAceit As Boolean) As System.Reflection.MethodBase
        ' Same search without logging.
        Return GetEntryMethod(includeAceit, Nothing)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Shared Function GetEntryMethod(ByVal includeAceit As Boolean, ByVal log As Log) As System.Reflection.MethodBase
        ' The Finally undoes the Indent even when the stack walk throws.
        Try
            If log IsNot Nothing Then
                log.Append("GetEntryMethod({0})", includeAceit)
                log.Indent()
            End If

            Dim appModeLocked As Boolean = False
            Dim candidate As System.Reflection.MethodBase = Nothing

            ' get call stack 
            Dim stackTrace As New StackTrace(True)

            ' get calling method name 
            Dim frame As StackFrame

            ' Walks from the outermost frame inward. The first matching frame wins, unless a
            ' RunMessageLoop frame lies between it and a later match. In a Windows Forms app
            ' that makes the first matching method inside the message loop replace Main.
            For stackIndex As Integer = stackTrace.FrameCount - 1 To 0 Step -1
                frame = stackTrace.GetFrame(stackIndex)
                Dim method = frame.GetMethod()

                If method IsNot Nothing Then
                    Dim assembly = method.DeclaringType.Assembly

                    If log IsNot Nothing Then
                        If assembly IsNot Nothing Then
                            log.Append("{0}.{1}", assembly.GetName().Name, method.Name)
                        Else
                            log.Append(method.Name)
                        End If
                    End If

                    ' Option Compare Text makes this name test case-insensitive. StartsWith
                    ' below is not affected by that option.
                    If method.Name = "RunMessageLoop" Then
                        appModeLocked = True
                        If log IsNot Nothing Then log.AppendIndented("-------------------------")
                    End If

                    If assembly IsNot Nothing Then
                        If method.DeclaringType.Namespace IsNot Nothing AndAlso method.DeclaringType.Namespace.StartsWith("Talnevio") Then
                            If includeAceit OrElse Not assembly.FullName.StartsWith("Aceit.") Then
                                ' Resetting the lock means a single RunMessageLoop frame
                                ' allows only one replacement.
                                If candidate Is Nothing OrElse appModeLocked Then
                                    candidate = method
                                    If log IsNot Nothing Then log.AppendIndented("^^^")
                                    appModeLocked = False
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            Return candidate
        Finally
            If log IsNot Nothing Then log.Unindent()
        End Try
    End Function

    '------------------------------------------------------------------------
    '   Id       : UTIL_RUNTIME_005
    '   Purpose  : Gets a production version of OS
    '              Windows NT 6.1 -> Windows 7
    '              Windows NT 5.1 -> Windows XP
    '              Otherwise Windows plus VersionString
    '------------------------------------------------------------------------
    Public Shared Function GetOSVersion() As String
        Dim result As String = Nothing
        Dim os = System.Environment.OSVersion

        Select Case os.Platform
            Case PlatformID.Win32S
                result = "Windows 3.1"
            Case PlatformID.Win32Windows
                Dim min = os.Version.Minor
                If min = 0 Then
                    result = "Windows 95"
                ElseIf min = 90 Then
                    result = "Windows ME"
                ElseIf min = 10 Then
                    'Note that the second edition has a Revision value of 2222A
                    result = "Windows 98" & Strings.IIf(os.Version.Revision.ToString = "2222A", " Second Edition")
                End If
            Case PlatformID.Win32NT
                'http://msdn.microsoft.com/en-us/library/ms724832%28VS.85%29.aspx
                Select Case os.Version.Major
                    Case 3
                        result = "Windows NT 3.51"
                    Case 4
                        result = "Windows NT 4.0"
                    Case 5
                        result = Strings.InlineSelect(os.Version.Minor, New String() {"Windows 2000", "Windows XP", "Windows 2003"})
                    Case 6
                        result = Strings.InlineSelect(os.Version.Minor, New String() {"Windows Vista", "Windows 7", "Windows 8"})
                End Select
        End Select

        ' With Option Compare Text, Nothing equals String.Empty, so unknown platforms and
        ' unmatched versions fall back to the raw VersionString.
        If result = String.Empty Then result = os.VersionString

        Return result
    End Function

    '------------------------------------------------------------------------
    '   Id       : UTIL_RUNTIME_006
    '   Purpose  : Gets the major minor version of the Aceit Library
    '------------------------------------------------------------------------
    Public Shared Function GetAssemblyVersion() As String

        Dim result As String = Nothing

        Try
            Dim utilAssembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim version As Version = utilAssembly.GetName().Version
            result = String.Format("{0}.{1}", version.Major, version.Minor)

        Catch ex As Exception
            ' do nada.
        End Try

        ' Nothing when the version cannot be read.
        Return result
    End Function

    '------------------------------------------------------------------------
    '   Id       : UTIL_RUNTIME_007
    '   Purpose  : Gets the date of the Aceit Library
    '------------------------------------------------------------------------
    Public Shared Function GetAssemblyDate() As DateTime

        Dim result As DateTime

        ' The file's last write time, so copying or touching the file changes the result. On
        ' an exception the result stays DateTime.MinValue.
        Try
            Dim utilAssembly = System.Reflection.Assembly.GetExecutingAssembly()
            result = System.IO.File.GetLastWriteTime(Strings.TrimPrefix(utilAssembly.CodeBase, "file:///"))

        Catch ex As Exception
            ' do nada.
        End Try

        Return result
    End Function

    ' Looks at the namespace to determine which assembly family it belongs to
    Public Shared Function GetAssemblyFamily(ByVal [namespace] As String, ByVal isAceitAssembly As Boolean) As String
        Dim result As String = Nothing

        ' Option Compare Text makes a Nothing namespace compare equal to empty, so it returns
        ' Nothing.
        If [namespace] <> String.Empty Then
            ' The match is case-insensitive and takes the first occurrence. The 6 added below
            ' is the length of "Aceit.".
            Dim index As Integer = [namespace].IndexOf("Aceit.", 0, StringComparison.CurrentCultureIgnoreCase)
            If index >= 0 Then
                result = [namespace].Substring(index + 6)
            End If

            ' "WeldeMex.Aceit.Util.Settings" gives "Util.Settings", or just "Util" when
            ' isAceitAssembly is False. With no dot after the prefix, the whole remainder is
            ' returned.
            If result <> String.Empty AndAlso Not isAceitAssembly Then
                ' find the project name... it should be the first part of the namespace;
                Dim projectIndex As Integer = result.IndexOf("."c)
                If projectIndex >= 1 Then
                    Return result.Substring(0, projectIndex)
                End If
            End If
        End If

        Return result
    End Function

End Class
