Namespace Drawing
    ''' <summary>
    ''' Turns icons into images for image lists and back. With free, the source is released once
    ''' converted (see Icons.Free).
    ''' </summary>
    Public Class Convert

        Private Sub New()
        End Sub

        ''' <summary>A bitmap of the icon, keeping its alpha where the system can read it.</summary>
        Public Shared Function ToImage(ByVal icon As Icon, Optional ByVal free As Boolean = False) As Image
            If icon Is Nothing Then Return Nothing
            Dim image As Bitmap
            Try
                image = Icons.GetAlphaBitmap(icon)
            Catch ex As System.Exception
                ' Without the system's icon calls (such as on Mono), the plain bitmap of the icon.
                image = icon.ToBitmap()
            End Try
            If free Then Icons.Free(icon)
            Return image
        End Function

        Public Shared Function ToIcon(ByVal bitmap As Bitmap, ByVal free As Boolean) As Icon
            If bitmap Is Nothing Then Return Nothing
            Dim icon As Icon = icon.FromHandle(bitmap.GetHicon())
            If free Then bitmap.Dispose()
            Return icon
        End Function

        ''' <summary>An icon of the handle; Nothing for a zero handle.</summary>
        Public Shared Function ToIcon(ByVal handle As IntPtr, ByVal free As Boolean) As Icon
            If handle = IntPtr.Zero Then Return Nothing
            Dim icon As Icon = icon.FromHandle(handle)
            If Not free Then Return icon
            Dim copy As Icon = CType(icon.Clone(), Icon)
            Icons.Free(handle)
            Return copy
        End Function

    End Class
End Namespace
