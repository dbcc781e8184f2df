' Shared helpers that turn icons and images into button images. Every path ends in GetImage(Image,
' Boolean), which copies the picture onto a new 32-bit ARGB bitmap one pixel wider and taller than
' the source and can dispose the source. The icon overloads first convert through Convert.ToImage
' and then dispose that intermediate image, so the caller owns only the returned bitmap.
Option Compare Text

Imports System.Drawing
Imports WeldeMex.Aceit.Util.Drawing
Imports System

Namespace Forms
<Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1053:StaticHolderTypesShouldNotHaveDefaultConstructors")> _
Public Class Buttons
    ''' <returns>An icon image of size 16x16</returns>
    Public Shared Function LoadIconImage(ByVal [enum] As IconEnum) As Image
        Return Buttons.GetImage(Icons.LoadIcon(16, [enum]), True)
    End Function

    ''' <returns>An icon image of size 16x16</returns>
    Public Shared Function LoadIconImage(ByVal [enum] As System.Enum) As Image
        Return Buttons.GetImage(Icons.LoadIcon(16, [enum]), True)
    End Function

    ''' <returns>A composite icon image of size 16x16</returns>
    Public Shared Function LoadCompositeIconImage(ByVal ParamArray descriptorArray As Object()) As Image
        ' Loads 16-pixel icons for the descriptors, passing the calling method along with them.
        Dim iconArray() As Icon = Icons.LoadIcons(16, Runtime.GetCallingMethod, descriptorArray)
        Dim compositeBitmap As Bitmap = Images.GetCompositeBitmap(16, 16, iconArray)
        Dim i As Integer

        ' Frees only icons that are not the same object as the matching descriptor, so Icon
        ' instances the caller passed in stay the caller's; the indexing requires iconArray to be
        ' no longer than descriptorArray.
        For i = 0 To iconArray.Length - 1
            If (iconArray(i) IsNot descriptorArray(i)) Then
                Icons.Free(iconArray(i))
            End If
        Next

        Return Buttons.GetImage(compositeBitmap, True)
    End Function

    ''' <returns>The icon image </returns>
    Public Shared Function GetImage(ByVal icon As Icon) As Image
        Return Buttons.GetImage(icon, False)
    End Function

    ''' <returns>The icon image </returns>
    Public Shared Function GetImage(ByVal icon As Icon, ByVal free As Boolean) As Image
        Dim iconImage As Image = Convert.ToImage(icon, free)

        ' A conversion that yields Nothing makes this overload return Nothing.
        If (iconImage IsNot Nothing) Then
            Return GetImage(iconImage, True)
        End If
    End Function

    ''' <returns>The icon image </returns>
    Public Shared Function GetImage(ByVal image As Image) As Image
        Return Buttons.GetImage(image, False)
    End Function

    ''' <returns>The icon image </returns>
    Public Shared Function GetImage(ByVal image As Image, ByVal dispose As Boolean) As Image
        If (image IsNot Nothing) Then
            ' For a 16x16 source the result is 17x17, with the source drawn at the top-left
            ' corner.
            Dim newBitmap As New Bitmap(image.Width + 1, image.Height + 1, Imaging.PixelFormat.Format32bppArgb)
            Dim bitmapGraphics As Graphics = Graphics.FromImage(newBitmap)

            bitmapGraphics.DrawImage(image, 0, 0)
            bitmapGraphics.Dispose()

            If (dispose = True) Then
                image.Dispose()
            End If

            Return newBitmap
        End If
    End Function
End Class
End Namespace
