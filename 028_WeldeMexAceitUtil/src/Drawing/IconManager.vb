Option Compare Text

Imports System.Collections
Imports System.Drawing
Imports System.Windows.Forms

Namespace Drawing

'''	Abstraction of an icon resource manager.
'''	This class simplifies the management of icon resources by encapsulating in one component the following powerful features:
''' - Provides a one-line mechanism for substituting most enumerations for their associated 16 x 16 icon.
''' - Provides a one-line image list population mechanism.
''' - Provides icon caching so that the same icon is loaded only once.
Public Class IconManager
    Inherits ImageManager

    ' Maps enumeration members to image list indices and defines whether or not
    ' the icon associated with the enumeration member should be destroyed (freed)
    '	when disposing the manager.
    Private mIconMap As Hashtable

    ''' <summary>
    ''' Edge length in pixels of icons loaded for enumeration members and of the square composite
    ''' bitmaps.
    ''' </summary>
    Private mPixels As Integer

#Region "Constructors"

    ''' Initializes a new instance of the class with the specified icon and color depth.
    Public Sub New()
        Me.New(16, ColorDepth.Depth32Bit)
    End Sub

    ''' Initializes a new instance of the class with the specified icon and color depth.
    Public Sub New(ByVal pixels As Integer)
        Me.New(pixels, ColorDepth.Depth32Bit)
    End Sub


    ''' Initializes a new instance of the class with the specified icon and color depth.
    Public Sub New(ByVal pixels As Integer, ByVal colorDepth As ColorDepth)
        ' Images are square: width and height both come from pixels.
        MyBase.New(pixels, pixels, colorDepth)
        mIconMap = New Hashtable
        mPixels = pixels
    End Sub

#End Region '	Constructors

#Region "Methods - Public"

	''' Returns the image index associated with the specified object.
	Public Function IndexOf(ByVal o As Object) As Integer
		' Any other kind of object falls through and returns 0, the index of the blank default
		' image.
		If TypeOf o Is Icon Then Return IndexOf(CType(o, Icon))
		If TypeOf o Is System.Enum Then Return IndexOf(CType(o, System.Enum))
	End Function


	Public Function IndexOf(ByVal [enum] As IconEnum) As Integer
		Return IndexOf(CType([enum], System.Enum))
	End Function

	''' Returns the image index associated with the specified enumeration member.
	Public Function IndexOf(ByVal [enum] As System.Enum) As Integer
		If Not mIconMap Is Nothing Then
            Dim index As Integer = -1
			If System.Enum.IsDefined([enum].GetType, [enum]) Then
				index = GetMappedIndex([enum])
				If index < 0 Then
                    Dim loadedIcon As Icon = Drawing.Icons.LoadIcon(mPixels, [enum])
					If Not loadedIcon Is Nothing Then
						index = Add(Drawing.Convert.ToImage(loadedIcon, True))
						mIconMap.Item([enum]) = New MapEntry(index)
					End If
				End If
			End If
            Return Math.LimitRange(index, 0, Int32.MaxValue)
		Else
			Throw New ObjectDisposedException(TypeName(Me))
		End If
	End Function

	''' Returns the image index associated with the specified icon.
	Public Function IndexOf(ByVal icon As Icon) As Integer
		If Not mIconMap Is Nothing Then
            Dim index As Integer = -1
			If Not icon Is Nothing Then
				index = GetMappedIndex(icon)
				If index < 0 Then
					index = Add(Drawing.Convert.ToImage(icon, False))
					' Entry marked not to be freed: an icon passed in here stays owned by the
					' caller.
					mIconMap.Item(icon) = New MapEntry(index, False)
				End If
			End If
            Return Math.LimitRange(index, 0, Int32.MaxValue)
		Else
			Throw New ObjectDisposedException(TypeName(Me))
		End If
	End Function


	''' Adds the specified icon to the image list with an image will be allocated (a new bitmap with the EXACT dimensions of this image list will be created).
	''' 
	'''<param name="icon">The icon to add to the image list.</param>
	'''
	Public Overloads Function Add(ByVal icon As Icon) As Integer
		Return Add(icon, False, False)
	End Function


	''' Adds the specified icon to the image list with an image will be allocated (a new bitmap with the EXACT dimensions of this image list will be created).
	''' 
	'''<param name="icon">The icon to add to the image list.</param>
	''' 
	'''<param name="free">Indicates whether or not to destroy (free) the specified icon as soon as it has been converted to a bitmap and added to the image list.</param>
	'''
	Public Overloads Function Add(ByVal icon As Icon, ByVal free As Boolean) As Integer
		Return Add(icon, free, False)
	End Function


	''' Adds the specified icon to the image list with an image will be allocated (a new bitmap with the EXACT dimensions of this image list will be created).
	''' 
	'''<param name="icon">The icon to add to the image list.</param>
	''' 
	'''<param name="free">Indicates whether or not to destroy (free) the specified icon as soon as it has been converted to a bitmap and added to the image list.</param>
	''' 
	'''<param name="cache">Indicates whether or not to remember the specified icon as being associated with the newly created bitmap that represents it.</param>
	'''
	Public Overloads Function Add(ByVal icon As Icon, ByVal free As Boolean, ByVal cache As Boolean) As Integer
		If Not mIconMap Is Nothing Then
			' With cache set, the conversion is told not to free the icon because the icon stays
			' on as a map key. Its free flag is stored in the entry instead and acted on in
			' Dispose.
			Dim index As Integer = Add(Drawing.Convert.ToImage(icon, (free AndAlso Not cache)))
			If cache AndAlso index >= 0 Then mIconMap.Item(icon) = New MapEntry(index, free)
			Return index
		Else
			Throw New ObjectDisposedException(TypeName(Me))
		End If
	End Function

	''' Adds the icon associated with the specified enumeration member and bitwise combination of enumeration member's values to the image list with an image will be allocated (a new bitmap with the EXACT dimensions of this image list will be created).
	''' 
	'''<param name="flags">A bitwise combination of enumeration members enumeration member's values.
	''' All members of flags must be members of the specified image list's enumeration (i.e. they must
	''' all be defined in the same enumeration class).</param>
	''' 
	'''<param name="enum">The index of the icon to add to the image list.</param>
	'''
	Public Overloads Function Add(ByVal flags As Integer, ByVal [enum] As IconEnum) As Integer
		Return Add(flags, CType([enum], System.Enum))
	End Function


	''' Adds the icon associated with the specified enumeration member and bitwise combination of enumeration member's values to the image list.
	''' A bitmap image will be allocated (a new bitmap with the EXACT dimensions of this image list will be created).
	''' 
	'''<param name="flags">A bitwise combination of enumeration members enumeration member's values.
	''' All members of flags must be members of the specified image list's enumeration (i.e. they must
	''' all be defined in the same enumeration class).</param>
	''' 
	'''<param name="enum">The enumeration member that identifies the icon to add to the image list.</param>
	'''
	Public Overloads Function Add(ByVal flags As Integer, ByVal [enum] As System.Enum) As Integer
		' Registers the member's image under flags. Unlike IndexOf, a member already cached is
		' appended again under the new flags, so one icon can stand for several flag combinations.
		' Returns -1 when the member is undefined or its icon cannot be loaded.
		If Not mIconMap Is Nothing Then
            Dim index As Integer = -1
			If System.Enum.IsDefined([enum].GetType, [enum]) Then
				index = GetMappedIndex([enum])
				If index < 0 Then
					Dim loadedIcon As Icon = Drawing.Icons.LoadIcon(mPixels, [enum])
					If Not loadedIcon Is Nothing Then
						index = MyBase.Add(flags, Drawing.Convert.ToImage(loadedIcon, True))
						mIconMap.Item([enum]) = New MapEntry(index)
					End If
				Else
					' Reuses the cached bitmap by index; MyBase.Add appends another copy of it and
					' records flags for that copy.
					index = MyBase.Add(flags, ImageList.Images.Item(index))
				End If
			End If
			Return index
		Else
			Throw New ObjectDisposedException(TypeName(Me))
		End If
	End Function

	''' Adds the specified icon to the image list with an image will be allocated (a new bitmap with the EXACT dimensions of this image list will be created).
	''' 
	'''<param name="flags">A bitwise combination of enumeration members enumeration member's values.
	''' All members of flags must be members of the specified image list's enumeration (i.e. they must
	''' all be defined in the same enumeration class).</param>
	''' 
	'''<param name="icon">The icon to add to the image list.</param>
	'''
	Public Overloads Function Add(ByVal flags As Integer, ByVal icon As Icon) As Integer
		Return Add(flags, icon, False)
	End Function


	''' Adds the specified icon to the image list with an image will be allocated (a new bitmap with the EXACT dimensions of this image list will be created).
	''' 
	'''<param name="flags">A bitwise combination of enumeration members enumeration member's values.
	''' All members of flags must be members of the specified image list's enumeration (i.e. they must
	''' all be defined in the same enumeration class).</param>
	''' 
	'''<param name="icon">The icon to add to the image list.</param>
	''' 
	'''<param name="free">Whether or not to destroy (free) the icon once it has been converted to a bitmap.
	''' This parameter exists as a convenience to Addd icons that have been retrieved using <c>GdiPlus.ExtractIconEx</c>.</param>
	'''
	Public Overloads Function Add(ByVal flags As Integer, ByVal icon As Icon, ByVal free As Boolean) As Integer
		If Not mIconMap Is Nothing Then
            ' The icon is never freed at conversion here; when free is True it is freed in Dispose
            ' through its map entry.
            Dim index As Integer = MyBase.Add(flags, Drawing.Convert.ToImage(icon, False))
			If index >= 0 Then mIconMap.Item(icon) = New MapEntry(index, free)
			Return index
		Else
			Throw New ObjectDisposedException(TypeName(Me))
		End If
	End Function

	''' Adds an icon based on a composite bitmap created from the specified icons to the image list.  A bitmap image will be allocated (a new bitmap with the EXACT dimensions of this image list will be created).
	''' 
	''' 		<param name="flags">A bitwise combination of enumeration members enumeration member's values.
	''' 									All members of flags must be members of the specified image list's enumeration (i.e. they must
	''' 									all be defined in the same enumeration class).</param>
	''' 	<param name="iconArray">The icons whose sum is to make up the bitmap that represents the new tab page icon that will be added
	''' 									to the image list.</param>
	'''
	Public Overloads Function Add(ByVal flags As Integer, ByVal ParamArray iconArray() As Icon) As Integer
		If Not mIconMap Is Nothing Then
			Dim bmp As Image = Drawing.Images.GetCompositeBitmap(mPixels, mPixels, iconArray)
			Dim index As Integer = MyBase.Add(flags, bmp)
			' As in ImageManager, the composite is released once the image list keeps its own copy.
			If ImageList.HandleCreated Then bmp.Dispose()
			Return index
		Else
			Throw New ObjectDisposedException(TypeName(Me))
		End If
	End Function

#End Region '	Methods

#Region "Methods - Protected"

	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		' The base disposes the image list first, and icons kept as map keys are released
		' afterwards. Only entries keyed by an Icon with Free set are freed; enumeration keys and
		' caller-owned icons are left alone.
		MyBase.Dispose(disposing)
        Dim key As Object
        Dim keyIcon As Icon
        Dim entry As MapEntry
		If Not mIconMap Is Nothing Then
			For Each key In mIconMap.Keys
				If TypeOf key Is Icon Then
					keyIcon = CType(key, Icon)
					entry = CType(mIconMap.Item(key), MapEntry)
					If Not entry Is Nothing AndAlso entry.Free Then Icons.Free(keyIcon)
				End If
			Next
			' Clearing the map marks the manager as disposed: every public method checks it and
			' throws ObjectDisposedException.
			mIconMap = Nothing
		End If
	End Sub

#End Region '	Methods - Protected

#Region "Methods - Private"

	''' <summary>
	''' Returns -1 for a null key or for a key not yet in the map.
	''' </summary>
	Private Function GetMappedIndex(ByVal key As Object) As Integer
		If Not key Is Nothing Then
            Dim entry As MapEntry = CType(mIconMap(key), MapEntry)
			If Not entry Is Nothing Then Return entry.ImageIndex
		End If
        Return -1
	End Function

#End Region '	Methods - Private

#Region "Nested Types"

	''' <summary>
	''' ImageIndex is the position in the image list. Free says whether Dispose must destroy the
	''' icon used as the key.
	''' </summary>
	Private Class MapEntry
		Public ImageIndex As Integer
		Public Free As Boolean

		Public Sub New(ByVal index As Integer)
			Me.New(index, False)
		End Sub

		Public Sub New(ByVal index As Integer, ByVal isFree As Boolean)
			ImageIndex = index
			Free = isFree
		End Sub
	End Class

#End Region	' Nested Types

End Class '	IconManager

End Namespace ' WeldeMex.Aceit.Util.Drawing
