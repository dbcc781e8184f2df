Option Compare Text

Namespace Forms

Public Class ZOrderManager

	Private Const HWND_BOTTOM As Int32 = 1
	Private Const HWND_TOP As Int32 = 0
	''' <summary>
	''' HWND_TOPMOST puts the window above all non-topmost windows; HWND_NOTOPMOST returns it to the
	''' normal band, at the top.
	''' </summary>
	Private Const HWND_TOPMOST As Int32 = -1
	Private Const HWND_NOTOPMOST As Int32 = -2
	Private Const HWND_NULL As Int32 = 0

	''' <summary>
	''' With both flags set, the position and size arguments are ignored.
	''' </summary>
	Private Const SWP_NOMOVE As Int32 = 2
	Private Const SWP_NOSIZE As Int32 = 1


	'* Sets window position
	Private Declare Function SetWindowPos Lib "user32" (ByVal hWnd As Int32, ByVal hWndInsertAfter As Int32, ByVal x As Int32, ByVal p3 As Int32, ByVal cY As Int32, ByVal p5 As Int32, ByVal wFlags As Int32) As Int32


	'* The timers used to force the topmost designation and to remove it after a delay of 10ms
	Private WithEvents mForceTopmost As System.Timers.Timer
	Private WithEvents mClearTopmost As System.Timers.Timer
	Private mhWnd As Int32


	'*
	'* CONSTRUCTOR
	'*
	''' <summary>Constructs a new z order manager</summary>
	Public Sub New(ByVal hWnd As Integer)
		'* Set window handle
		mhWnd = hWnd
	End Sub


	'*
	'* PUBLIC METHODS
	'*
	''' <summary>Starts force topmost timer</summary>
	Public Sub ForceTopmostIndirect()
		If mhWnd <> 0 Then
			' System.Timers.Timer fires on a thread-pool thread, so SetWindowPos is called off the
			' UI thread.
			If mForceTopmost IsNot Nothing Then mForceTopmost.Dispose()
			mForceTopmost = New System.Timers.Timer(10)
			mForceTopmost.Enabled = True
		End If
	End Sub


	''' <summary>Forces topmost</summary>
	Public Sub ForceTopmostDirect()
		'* Validate
		If mhWnd = 0 Then Return

		'* Make the modal the topmost form (Win32 API call) 
		SetWindowPos(mhWnd, HWND_TOPMOST, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE)

		'* Start the timer to remove the topmost designation
		If mClearTopmost IsNot Nothing Then mClearTopmost.Dispose()
		mClearTopmost = New System.Timers.Timer(10)
		' The window stays topmost for about 10 ms, then drops back while staying ahead of other
		' normal windows.
		mClearTopmost.Enabled = True
	End Sub


	''' <summary>Clears the forced topmost flag</summary>
	Public Sub ClearTopmost()
		'* Validate
		If mhWnd = 0 Then Return

		'* Call the Win32 API to remove the TOPMOST attribute of the window
		SetWindowPos(mhWnd, HWND_NOTOPMOST, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE)
	End Sub


	'*
	'* PRIVATE EVENTS
	'*
	''' <summary>Forces the topmost on a specified interval</summary>
	Private Sub OnForcingTopmost(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles mForceTopmost.Elapsed
		' Disabled first so the repeating timer fires only once.
		mForceTopmost.Enabled = False
		ForceTopmostDirect()
	End Sub

	''' <summary>Clears the forced topmost on a specified interval</summary>
	Private Sub OnClearingTopmost(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles mClearTopmost.Elapsed
		mClearTopmost.Enabled = False
		ClearTopmost()
	End Sub

End Class

End Namespace
