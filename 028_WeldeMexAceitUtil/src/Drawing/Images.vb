' Layers images and icons into composite bitmaps, and shows splash screens either on the caller's
' thread or on a new STA thread. A splash image loaded from a file belongs to this class and is
' disposed once the splash closes. An image passed in by the caller is left for the caller to
' dispose.
Option Compare Text

Imports System.Collections
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Threading

Imports WeldeMex.Aceit.Util.Environment
Imports WeldeMex.Aceit.Util.Drawing

Namespace Drawing
Public Class Images

	''' <summary>
	''' Bundles the splash arguments so that one boxed Object can be handed to DrawSplash through
	''' Thread.Start.
	''' </summary>
	Private Structure SplashInfo
		Public image As Image
		Public duration As Integer
		Public ownsImage As Boolean
	End Structure

#Region "Public Methods"

	''' <summary>
	''' Draws each component at the top-left of a transparent 32bpp canvas, so later items paint
	''' over earlier ones. Bitmaps made from icons are disposed after drawing, while images the
	''' caller passed in are not.
	''' </summary>
	Public Shared Function GetCompositeBitmap(ByVal width As Integer, ByVal height As Integer, ByVal components As ICollection) As Bitmap
		Dim composite As Bitmap = New Bitmap(width, height, PixelFormat.Format32bppArgb)
		Dim g As Graphics = Graphics.FromImage(composite)
		Dim o As Object
		Dim img As Image
		For Each o In components
			If TypeOf o Is Image Then
				img = CType(o, Image)
			Else
				If TypeOf o Is Icon Then
					img = Convert.ToImage(CType(o, Icon))
				End If
			End If
			g.DrawImage(img, 0, 0)
			If img IsNot o Then
				img.Dispose()
			End If
		Next
		g.Dispose()
		Return composite
	End Function

	Public Overloads Shared Sub ShowSplash(ByVal imageFile As String, ByVal duration As Integer, ByVal wait As Boolean)
		Dim fileName As String
		fileName = FileLocations.GetQualifiedFileName(imageFile, FileLocationEnum.Images)
		If File.Exists(fileName) Then
			ShowSplash(Image.FromFile(fileName), duration, wait, True)
		End If
	End Sub

	'''	Makes splash image visible on the desktop.
	Public Overloads Shared Sub ShowSplash(ByVal image As Image, ByVal duration As Integer, ByVal wait As Boolean)
		ShowSplash(image, duration, wait, False)
	End Sub

	Private Overloads Shared Sub ShowSplash(ByVal image As Image, ByVal duration As Integer, ByVal wait As Boolean, ByVal ownsImage As Boolean)
		If Not image Is Nothing Then
			Dim info As SplashInfo
			info.image = image
			info.duration = Math.LimitRange(duration, 1, 10)
			info.ownsImage = ownsImage
			If wait Then
				DrawSplash(info)
			Else
				' When wait is False, the caller returns at once and the dialog runs on its own
				' thread, set to STA because Windows Forms dialogs need it.
				Dim t As New Thread(AddressOf DrawSplash)
				t.SetApartmentState(ApartmentState.STA)
				t.Start(info)
			End If
		End If
	End Sub

	Private Shared Sub DrawSplash(ByVal info As Object)
		If TypeOf info Is SplashInfo Then
			Dim spi As SplashInfo = CType(info, SplashInfo)
			Dim splash As SplashScreen = New SplashScreen(spi.image, spi.duration)
			splash.ShowDialog()
			splash.Dispose()
			' Only images that this class loaded from a file are disposed here.
			If spi.ownsImage Then
				spi.image.Dispose()
			End If
		End If
	End Sub

#End Region '	Public Methods
End Class
End Namespace ' WeldeMex.Aceit.Util.Drawing
