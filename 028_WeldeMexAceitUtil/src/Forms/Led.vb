' Shows an on/off LED picture for a PictureBox or a Form and can flash it from timer threads. The
' constructor loads both pictures once, and IsOn swaps the one shown. Blink arms mBlinkOnTimer;
' its callback BlinkOn turns the LED on and arms the one-shot mBlinkOffTimer, so BlinkOff turns it
' off again after the duration. The callbacks and Dispose share mSync and mIsDisposed, so a
' callback that gets the lock after Dispose does nothing.
Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms

Namespace Forms
  Public Class Led
    Implements IDisposable

  #Region " Data "
    Private mControl As Control
    Private mColor As LedColorEnum
    Private mIsOn As Boolean
    ''' <summary>
    ''' Holds Images for a PictureBox and Icons for a Form, chosen in the constructor.
    ''' </summary>
    Private mOnPicture, mOffPicture As Object
    Private mIsDisposed As Boolean
    Private ReadOnly mSync As New Object

    ''' <summary>
    ''' Both timers start stopped, with an infinite due time and period; only Blink and BlinkOn
    ''' change them, and their callbacks run on thread-pool threads.
    ''' </summary>
    Private mBlinkOnTimer As New System.Threading.Timer(AddressOf BlinkOn, Nothing, Timeout.Infinite, Timeout.Infinite)
    Private mBlinkOffTimer As New System.Threading.Timer(AddressOf BlinkOff, Nothing, Timeout.Infinite, Timeout.Infinite)
    Private mBlinkDuration As Int32
    Private mBlinkPeriod As Int32
    ''' <summary>
    ''' Remaining flashes; a negative count is never decremented, so the LED keeps blinking while it
    ''' stays negative.
    ''' </summary>
    Private mBlinkCount As Int32
  #End Region

  #Region " Construction "
    Public Shared Function GetIcon(ByVal color As LedColorEnum, ByVal isOn As Boolean) As Icon
      If Not System.Enum.IsDefined(GetType(LedColorEnum), color) Then Throw New ArgumentOutOfRangeException("color")

      ' The resource name is the color member's name, then "Led", then "On" or "Off"; an undefined
      ' color was rejected above.
      Dim resourceName As String = String.Format("{0}Led{1}", color.ToString, IIf(isOn, "On", "Off"))
      Return Drawing.Icons.LoadIcon(16, resourceName)
    End Function

    Public Sub New(ByVal control As Form, ByVal color As LedColorEnum, ByVal isOn As Boolean)
      Me.New(DirectCast(control, Control), color, isOn)
    End Sub

    Public Sub New(ByVal control As PictureBox, ByVal color As LedColorEnum, ByVal isOn As Boolean)
      Me.New(DirectCast(control, Control), color, isOn)
    End Sub

    Private Sub New(ByVal control As Control, ByVal color As LedColorEnum, ByVal isOn As Boolean)
      If control Is Nothing Then Throw New ArgumentNullException("control")
      Me.mControl = control
      Me.mColor = color

      'Load LED icons
      Dim onIcon As Icon = GetIcon(mColor, True)
      ' Both pictures are loaded once here and reused for every later switch; a PictureBox needs
      ' them as Images, while a Form keeps the Icons.
      Dim offIcon As Icon = GetIcon(mColor, False)
      If TypeOf mControl Is PictureBox Then
        Me.mOnPicture = Convert.ToImage(onIcon, True)
        Me.mOffPicture = Convert.ToImage(offIcon, True)
      ElseIf TypeOf mControl Is Form Then
        Me.mOnPicture = onIcon
        Me.mOffPicture = offIcon
      Else
        Throw New ArgumentException("control type not supported", "control")
      End If

      ' Going through the property applies the starting picture to the control instead of only
      ' storing the flag.
      Me.IsOn = isOn
    End Sub

  #End Region 'Construction

  #Region " Methods "
    Public ReadOnly Property Color() As LedColorEnum
      Get
        If Me.mIsDisposed Then Throw New ObjectDisposedException(TypeName(Me))
        Return Me.mColor
      End Get
    End Property

    Public Property IsOn() As Boolean
      Get
        If Me.mIsDisposed Then Throw New ObjectDisposedException(TypeName(Me))
        Return Me.mIsOn
      End Get
      Set(ByVal value As Boolean)
        If Not Me.mIsDisposed Then
          Me.mIsOn = value
          Dim obj As Object = Microsoft.VisualBasic.IIf(Me.mIsOn, Me.mOnPicture, Me.mOffPicture)
          If TypeOf Me.mControl Is PictureBox Then
            Dim pb As PictureBox = DirectCast(Me.mControl, PictureBox)
            ' Timer callbacks call this setter off the UI thread, so the image change is queued
            ' onto the control's thread; a call made on the UI thread sets it at once.
            If pb.InvokeRequired Then
              pb.BeginInvoke(New Action(Of Image)(AddressOf SetPictureBoxImage), DirectCast(obj, Image))
            Else
              pb.Image = DirectCast(obj, Image)
            End If
          ElseIf TypeOf mControl Is Form Then
          End If
        Else
          Throw New ObjectDisposedException(TypeName(Me))
        End If
      End Set
    End Property

    Private Sub SetPictureBoxImage(ByVal img As Image)
      DirectCast(Me.mControl, PictureBox).Image = img
    End Sub

    Public Sub Blink(ByVal duration As Int32)
      ' A period of -1 equals Timeout.Infinite, so the on-timer fires once, immediately, and a
      ' count of 1 gives a single flash lasting duration milliseconds.
      Me.Blink(duration, -1, 1)
    End Sub

    Public Sub Blink(ByVal duration As Int32, ByVal period As Int32, count As Int32)
      If Not Me.mIsDisposed Then
        Me.mBlinkDuration = duration
        Me.mBlinkPeriod = period
        Me.mBlinkCount = count
        ' Due time 0 starts the first flash right away, and the period repeats BlinkOn. Example:
        ' duration 200, period 1000 and count 3 turn the LED on at 0, 1000 and 2000 ms and off 200
        ' ms after each; the call at 3000 ms finds count 0 and stops the timer.
        Me.mBlinkOnTimer.Change(0, period)
      Else
        Throw New ObjectDisposedException(TypeName(Me))
      End If
    End Sub

    Private Sub BlinkOn(ByVal o As Object)
      ' Shares the lock with Dispose, so a callback that runs after disposal sees mIsDisposed and
      ' does nothing.
      SyncLock Me.mSync
      If Not Me.mIsDisposed Then
        If Me.mBlinkCount <> 0 Then
          If Me.mBlinkCount > 0 Then
            Me.mBlinkCount -= 1
          End If
          Me.IsOn = True
          ' One-shot: the off-timer fires once, duration milliseconds after this flash began.
          Me.mBlinkOffTimer.Change(Me.mBlinkDuration, Timeout.Infinite)
        Else
          Me.mBlinkOnTimer.Change(Timeout.Infinite, Timeout.Infinite)
        End If
      End If
      End SyncLock
    End Sub

    Private Sub BlinkOff(ByVal o As Object)
      SyncLock Me.mSync
      If Not Me.mIsDisposed Then
        Me.IsOn = False
      End If
      End SyncLock
    End Sub
  #End Region

  #Region " IDisposable "
    Public Sub Dispose() Implements IDisposable.Dispose
      Me.Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
        If TypeOf Me.mOnPicture Is IDisposable Then
          DirectCast(Me.mOnPicture, IDisposable).Dispose()
          Me.mOnPicture = Nothing
        End If

        If TypeOf Me.mOffPicture Is IDisposable Then
          DirectCast(Me.mOffPicture, IDisposable).Dispose()
          Me.mOffPicture = Nothing
        End If

        SyncLock Me.mSync
        If Me.mBlinkOnTimer IsNot Nothing Then
          Me.mBlinkOnTimer.Dispose()
          Me.mBlinkOnTimer = Nothing
        End If

        If Me.mBlinkOffTimer IsNot Nothing Then
          Me.mBlinkOffTimer.Dispose()
          Me.mBlinkOffTimer = Nothing
        End If

        Me.mIsDisposed = True
        End SyncLock
      End If
    End Sub
  #End Region

  End Class
End Namespace
