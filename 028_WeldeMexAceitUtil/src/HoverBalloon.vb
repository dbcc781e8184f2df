' Shows a Win32 balloon tooltip over a control by creating a native tooltips_class32 window held
' by a NativeWindow. SetToolTip builds that window and registers the control's client area as the
' tool, applying MaximumWidth, Title and TitleIcon at that moment, so those properties must be set
' before the call. Each SetToolTip destroys the previous window first, so one instance serves one
' tip at a time, and Dispose destroys the last one.
Option Compare Text

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' HoverBalloon class allows to show default tips in balloon style.
''' </summary>
Public Class HoverBalloon
    Implements IDisposable

#Region " Constructor(s) "

    Public Sub New()
        ' Nothing at this point...
    End Sub

    ''' <summary>
    ''' Replaces the default maximum tip width of 250 pixels.
    ''' </summary>
    Public Sub New(ByVal maximumWidth As Integer)
        Me.New()
        Me.mMaximumWidth = maximumWidth
    End Sub

#End Region

#Region " Properties "

    Public Property MaximumWidth() As Integer
        Get
            Return mMaximumWidth
        End Get
        Set(ByVal value As Integer)
            mMaximumWidth = value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return mTitle
        End Get
        Set(ByVal value As String)
            mTitle = value
        End Set
    End Property

    Public Property TitleIcon() As TooltipIconEnum
        Get
            Return mTitleIcon
        End Get
        Set(ByVal value As TooltipIconEnum)
            mTitleIcon = value
        End Set
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Disposes the HoverBalloon.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Gets the tip for a Control.
    ''' </summary>
    ''' <param name="parent">The Control to get the tip for.</param>
    ''' <returns>The tip on the Control.</returns>
    Public Function GetToolTip(ByVal parent As Control) As String
        ' Returns the text from the last SetToolTip that got this far, whatever control is passed.
        Return mTipText
    End Function

    ''' <summary>
    ''' Sets the tip on a Control.
    ''' </summary>
    ''' <param name="parent">The Control to set the tip on.</param>
    ''' <param name="tipText">The tip to show on the Control.</param>
    Public Sub SetToolTip(ByVal parent As Control, ByVal tipText As String)
        Try
            tipText = Strings.AutoSelect(tipText, String.Empty)
            Dim cp As New Windows.Forms.CreateParams()
            cp.ClassName = TOOLTIPS_CLASS
            cp.Style = WS_POPUP Or TTS_ALWAYSTIP Or TTS_NOPREFIX Or TTS_BALLOON
            ' Reading Handle creates the parent's window if needed; a Nothing parent throws here
            ' and the catch leaves the earlier tooltip and text as they were.
            cp.Parent = parent.Handle

            ' Only one native window is kept; an earlier tooltip window is destroyed before the
            ' new one is created, so calling again for another control removes the tip from the
            ' first one.
            If (mNativeWindow Is Nothing) Then
                mNativeWindow = New NativeWindow()
            Else
                mNativeWindow.DestroyHandle()
            End If

            mNativeWindow.CreateHandle(cp)

            Dim ti As New TOOLINFO()
            ti.cbSize = Marshal.SizeOf(ti)
            ' TTF_SUBCLASS lets the tooltip watch the parent's mouse messages itself, and
            ' TTF_TRANSPARENT passes mouse messages through to the window underneath.
            ti.uFlags = TTF_SUBCLASS Or TTF_TRANSPARENT
            ti.hwnd = parent.Handle
            ti.lpszText = tipText
            ' Win32 RECT holds left, top, right, bottom while Rectangle holds X, Y, Width, Height;
            ' because GetClientRect returns 0 for left and top, Width and Height receive the
            ' client size and the two layouts agree.
            GetClientRect(parent.Handle, ti.rect)

            ' Unmanaged copy of the structure for TTM_ADDTOOL; if the pointer is zero no tool,
            ' width, delay or title is applied, yet the text is still recorded below.
            Dim ptrTI As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(ti))

            If (ptrTI.Equals(IntPtr.Zero) = False) Then
                Marshal.StructureToPtr(ti, ptrTI, False)
                SendMessage(mNativeWindow.Handle, TTM_ADDTOOL, 0, ptrTI)
                ' SendMessage is synchronous, so once TTM_ADDTOOL returns, the marshaled text
                ' string is released with DestroyStructure and then the block itself is freed.
                Marshal.DestroyStructure(ptrTI, GetType(TOOLINFO))
                Marshal.FreeHGlobal(ptrTI)

                SendMessage(mNativeWindow.Handle, TTM_SETMAXTIPWIDTH, 0, CType(mMaximumWidth, IntPtr))

                ' Keeps the balloon visible for up to 30000 ms, that is 30 seconds, before it
                ' hides.
                SendMessage(mNativeWindow.Handle, TTM_SETDELAYTIME, TTDT_AUTOPOP, CType(30000, IntPtr))
                ' With VB string comparison a Nothing title also equals String.Empty, so it skips
                ' this branch too.
                If (mTitle <> String.Empty) Then ' for empty title don't set title
                    Dim tPtr = Marshal.StringToHGlobalAuto(mTitle)
                    ' The icon enum goes in wParam; the title buffer is freed right after the
                    ' synchronous call.
                    SendMessage(mNativeWindow.Handle, TTM_SETTITLE, mTitleIcon, tPtr)
                    Marshal.FreeHGlobal(tPtr)
                End If
            End If

            mTipText = tipText
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region " Constants "

    Private Const TOOLTIPS_CLASS As String = "tooltips_class32"
    Private Const WS_POPUP As Integer = &H80000000

    ' Window pos constants
    Private Const SWP_NOSIZE As Integer = &H1
    Private Const SWP_NOMOVE As Integer = &H2
    Private Const SWP_NOACTIVATE As Integer = &H10
    Private Const WM_USER As Integer = &H400
    Private Shared ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)

    Private Const TTS_ALWAYSTIP As Integer = &H1
    Private Const TTS_NOPREFIX As Integer = &H2
    Private Const TTS_BALLOON As Integer = &H40
    Private Const TTF_SUBCLASS As Integer = &H10
    Private Const TTF_TRANSPARENT As Integer = &H100

    Private Const TTM_SETDELAYTIME As Integer = (WM_USER + 3)
    Private Const TTM_ADDTOOL As Integer = (WM_USER + 50)
    Private Const TTM_DELTOOL As Integer = (WM_USER + 5)
    Private Const TTM_NEWTOOLRECT As Integer = (WM_USER + 6)
    Private Const TTM_GETTOOLINFO As Integer = (WM_USER + 8)
    Private Const TTM_SETTOOLINFOA As Integer = (WM_USER + 9)
    Private Const TTM_TRACKACTIVATE As Integer = (WM_USER + 17)


    Private Const TTM_TRACKPOSITION As Integer = (WM_USER + 18)
    Private Const TTM_SETTIPBKCOLOR As Integer = (WM_USER + 19)
    Private Const TTM_SETTIPTEXTCOLOR As Integer = (WM_USER + 20)
    Private Const TTM_SETMAXTIPWIDTH As Integer = (WM_USER + 24)
    Private Const TTM_SETTITLE As Integer = (WM_USER + 33)


    Private Const TTDT_AUTOMATIC As Integer = 0
    Private Const TTDT_RESHOW As Integer = 1
    Private Const TTDT_AUTOPOP As Integer = 2
    Private Const TTDT_INITIAL As Integer = 3

#End Region

#Region " TOOLINFO Structure "

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure TOOLINFO
        Public cbSize As Integer
        Public uFlags As Integer
        Public hwnd As IntPtr
        Public uId As IntPtr
        Public rect As Rectangle
        Public hinst As IntPtr
        <MarshalAs(UnmanagedType.LPTStr)> _
        Public lpszText As String
        Public lParam As Integer
    End Structure

#End Region

#Region " Dll imports for callling Win32 API functions "

    <DllImport("User32", SetLastError:=True)> _
    Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean
    End Function

    <DllImport("User32", SetLastError:=True)> _
    Private Shared Function GetClientRect(ByVal hWnd As IntPtr, ByRef lpRect As Rectangle) As Integer
    End Function

    <DllImport("User32", SetLastError:=True)> _
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer
    End Function

#End Region

#Region " Private Methods "

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The handle is destroyed at most once; later calls only set the flag again.
        If (mDisposed = False) Then
            If (mNativeWindow IsNot Nothing) Then
                mNativeWindow.DestroyHandle()
            End If
        End If

        mDisposed = True
    End Sub

#End Region

#Region " Private Members "

    Private mNativeWindow As NativeWindow
    Private mMaximumWidth As Integer = 250
    Private mTipText As String = ""
    Private mTitle As String = ""
    Private mTitleIcon As TooltipIconEnum = TooltipIconEnum.None
    Private mDisposed As Boolean = False

#End Region

End Class
