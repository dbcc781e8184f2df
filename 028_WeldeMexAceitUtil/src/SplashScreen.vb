' Splash form that paints an image stretched over its whole surface and closes itself after a set
' number of seconds. The one-shot timer is created inside the form's component container and
' started when the form loads. On its first tick it is stopped and disposed, and then the form
' closes.
Option Strict On

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Imports System.Drawing.Drawing2D

Friend Class SplashScreen

#Region " Object Interface "

    Private Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Sub New(ByVal image As Image, ByVal duration As Integer)
        Me.New()

        mImage = image

        mTimer = New Timer(Me.components)
        ' Duration is in seconds: 3 gives a 3000 ms interval.
        mTimer.Interval = duration * 1000

    End Sub

#End Region

#Region " Protected methods "

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)

        With e.Graphics
            .SmoothingMode = SmoothingMode.HighQuality
            .InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            .CompositingMode = CompositingMode.SourceOver
            .CompositingQuality = CompositingQuality.GammaCorrected

            ' The image is scaled to the form's current size, so its aspect ratio is not kept.
            .DrawImage(mImage, New Rectangle(0, 0, Me.Width, Me.Height))
        End With

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)

        AddHandler mTimer.Tick, AddressOf OnTimer

        mTimer.Enabled = True
        mTimer.Start()

        MyBase.OnLoad(e)

    End Sub

    Private Sub OnTimer(ByVal sender As Object, ByVal e As EventArgs)

        mTimer.Stop()
        mTimer.Dispose()
        Me.Close()

    End Sub

#End Region

#Region " Data "

    Private mImage As Image
    Private mTimer As Timer

#End Region

End Class
