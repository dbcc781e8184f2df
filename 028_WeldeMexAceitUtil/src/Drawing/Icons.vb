Option Compare Text
Option Explicit On
Option Strict On

Imports System
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Win32

Namespace Drawing
''' Utility class containing several convenient icon retrieval and extraction 
''' methods.
Public Class Icons

	'	Constants for SHGetFileInfo flags
	Const SHGFI_ICON As Integer = &H100
	''' <summary>
	''' ORed with SHGFI_ICON to ask for the small icon; the large icon is the default since its flag
	''' value is 0.
	''' </summary>
	Const SHGFI_SMALLICON As Integer = &H1
	Const SHGFI_LARGEICON As Integer = &H0

	Private Declare Ansi Function ExtractIcon Lib "Shell32.dll" (ByVal hInst As Integer, ByVal FileName As String, ByVal nIconIndex As Integer) As IntPtr

	<DllImport("User32.dll", EntryPoint := "DestroyIcon", ExactSpelling := true, CharSet := CharSet.Ansi, SetLastError := true)> Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Integer
	End Function

	Private Declare Ansi Function GetModuleHandle Lib "Kernel32.dll" (ByVal lpModuleName As String) As Integer

	Private Declare Auto Function SHGetFileInfo Lib "shell32.dll" ( _
	 ByVal pszPath As String, _
	 ByVal dwFileAttributes As Integer, _
	 ByRef psfi As SHFILEINFO, _
	 ByVal cbFileInfo As Integer, _
	 ByVal uFlags As Integer) As IntPtr

	<DllImport("gdi32.dll", SetLastError:=True)> _
		Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
	End Function

	<DllImport("user32", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
		Private Shared Function GetIconInfo(ByVal hIcon As IntPtr, ByRef piconinfo As ICONINFO) As Boolean
	End Function

	''' <summary>
	''' Field order and the fixed buffer sizes must match the native SHFILEINFO layout:
	''' szDisplayName holds MAX_PATH (260) characters and szTypeName holds 80.
	''' </summary>
	<StructLayoutAttribute(LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
	Private Structure SHFILEINFO

		Public Sub New(ByVal dwAttributes As Integer)
			Me.hIcon = IntPtr.Zero
			Me.iIcon = 0
			Me.dwAttributes = dwAttributes
			' Pre-filled with nulls to the fixed lengths the marshaller copies.
			Me.szDisplayName = New [String](Chr(0), 260)
			Me.szTypeName = New [String](Chr(0), 80)
		End Sub

		Public hIcon As IntPtr
		Public iIcon As Integer
		Public dwAttributes As Integer
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
	End Structure


	'	Size options for Windows icons
	Public Enum SizeEnum As Integer
		Small = 16
		Large = 32
	End Enum

	''' 	Delegate for specifying a function to retrieve an icon 
	'''		from an item.
	Public Delegate Function GetIconDelegate(Of T)(ByVal item As T, ByVal size As SizeEnum) As Icon

#Region "Public Load Methods"

	''' <summary>Loads an icon from the manifest resource of the specified type.</summary>
	Public Shared Function LoadIcon(ByVal pixels As Integer, ByVal name As String, ByVal assembly As System.Reflection.Assembly, ByVal [namespace] As String) As Icon
		Dim resourceStream As Stream

		' Resource names take the form namespace.name.ico, so namespace My.Icons and name Open
		' give My.Icons.Open.ico. A missing resource gives Nothing.
		resourceStream = assembly.GetManifestResourceStream([namespace] & "." & name & ".ico")
		If Not resourceStream Is Nothing Then
            ' Icon picks the image in the .ico file closest to the requested size.
            Return New Icon(resourceStream, pixels, pixels)
		End If
	End Function

	''' <summary>Loads an icon of the specified name from the manifest resource of the calling method's type.</summary>
	Public Shared Function LoadIcon(ByVal pixels As Integer, ByVal name As String) As Icon
		' The caller's type decides the assembly and namespace, so this must be called directly
		' from the code that owns the resource.
		Return LoadIcon(pixels, name, Runtime.GetCallingMethod())
	End Function

	''' <summary>Loads an icon of the specified name from the manifest resource of the specified method's type.</summary>
	Public Shared Function LoadIcon(ByVal pixels As Integer, ByVal name As String, ByVal method As MethodBase) As Icon
		If Not method Is Nothing Then Return LoadIcon(pixels, name, method.DeclaringType)
	End Function

	''' <summary>Loads an icon of the specified name from the manifest resource of the specified object's type.</summary>
	Public Shared Function LoadIcon(ByVal pixels As Integer, ByVal name As String, ByVal o As Object) As Icon
		If Not o Is Nothing Then Return LoadIcon(pixels, name, o.GetType)
	End Function

	''' <summary>Loads an icon of the specified name from the manifest resource of the type.</summary>
	Public Shared Function LoadIcon(ByVal pixels As Integer, ByVal name As String, ByVal type As System.Type) As Icon
		If Not type Is Nothing Then
			Dim typeAssembly As System.Reflection.Assembly = type.Assembly

			'	Test whether or not this is a VB project
			If typeAssembly Is System.Reflection.Assembly.GetExecutingAssembly Then
				Return LoadIcon(pixels, name, typeAssembly, Globals.RootNamespace)
			Else
				Return LoadIcon(pixels, name, typeAssembly, type.Namespace)
			End If
		End If
	End Function

    ''' <summary>Loads an icon of the specified name from the manifest resource of the type.</summary>
    Public Shared Function LoadIcon(ByVal pixels As Integer, ByVal name As String, ByVal type As System.Type, ByVal [namespace] As String) As Icon
        If Not type Is Nothing Then Return LoadIcon(pixels, name, type.Assembly, [namespace])
    End Function

    ''' <summary>Loads an icon of the specified name from the manifest resource of the specified enumeration member's type (which must be defined in the same namespace as the specified enumeration member).</summary>
    Public Shared Function LoadIcon(ByVal pixels As Integer, ByVal [enum] As IconEnum) As Icon
        ' IconEnum resources are looked up under the root namespace in the assembly that defines
        ' the enumeration.
        Return LoadIcon(pixels, [enum].ToString(), [enum].GetType, Globals.RootNamespace)
    End Function

    ''' <summary>Loads an icon of the specified name from the manifest resource of the specified enumeration member's type (which must be defined in the same namespace as the specified enumeration member).</summary>
    Public Shared Function LoadIcon(ByVal pixels As Integer, ByVal [enum] As System.Enum) As Icon
        ' The member name becomes the resource name, so renaming a member means renaming its .ico
        ' resource too.
        Return LoadIcon(pixels, [enum].ToString(), [enum].GetType)
    End Function

    ''' <summary>Loads an icon of the specified name from the manifest resource of the specified enumeration member's type (which must be defined in the same namespace as the specified enumeration member).</summary>
    Public Shared Function LoadIcon(ByVal pixels As Integer, ByVal [enum] As System.Enum, ByVal [namespace] As String) As Icon
        Return LoadIcon(pixels, [enum].ToString(), [enum].GetType, [namespace])
    End Function

#End Region '	Public Load Methods

#Region "Public Load Icons Methods"

	''' <summary>Loads the specified array of icons from a list of descriptors that may be <see cref='IconEnum'/> members, <see cref='string'/> specifiers, or <b>Icon</b> objects. The latter is returned unmodified.</summary>
	'''
	''' 	<param name="descriptorArray">An array of descriptors of the icons to load.</param>
	'''
	Public Shared Function LoadIcons(ByVal pixels As Integer, ByVal ParamArray descriptorArray() As Object) As Icon()
		Return LoadIcons(pixels, Runtime.GetCallingMethod, descriptorArray)
	End Function


	''' <summary>Loads the specified array of icons from a list of descriptors that may be <see cref='IconEnum'/> members, <see cref='string'/> specifiers, or <b>Icon</b> objects. The latter is returned unmodified.</summary>
	'''
	''' 	<param name="method">The method that provides the namespace and assembly context for all string descriptors.</param>
	''' 	<param name="descriptorArray">An array of descriptors of the icons to load.</param>
	'''
	Public Shared Function LoadIcons(ByVal pixels As Integer, ByVal method As MethodBase, ByVal ParamArray descriptorArray() As Object) As Icon()
		' One slot per descriptor, in the same order. Descriptors of any other type, and resources
		' that are not found, leave Nothing in their slot.
		Dim iconArray(descriptorArray.Length - 1) As Icon

		Dim obj As Object
		For i As Integer = 0 To descriptorArray.Length - 1
			obj = descriptorArray(i)
			If TypeOf obj Is Icon Then
				iconArray(i) = CType(obj, Icon)
			Else
				If TypeOf obj Is System.Enum Then
					iconArray(i) = LoadIcon(pixels, CType(obj, System.Enum))
				Else
					If TypeOf obj Is String Then
						' Strings are resolved against the type of method, which for the
						' ParamArray-only overload is the calling method.
						iconArray(i) = LoadIcon(pixels, CStr(obj), method)
					End If
				End If
			End If
		Next

		Return iconArray
	End Function

	''' <summary>Loads an icon based on a composite bitmap.</summary>
	Public Shared Function LoadCompositeIcon(ByVal pixels As Integer, ByVal ParamArray descriptorArray() As Object) As Icon
		Dim composite As Bitmap

		' GetCallingMethod is called here rather than in LoadIcons, so string descriptors resolve
		' against this method's caller.
		Dim iconArray() As Icon = LoadIcons(pixels, Runtime.GetCallingMethod, descriptorArray)
		composite = Images.GetCompositeBitmap(pixels, pixels, iconArray)

		Dim i As Integer
		For i = 0 To iconArray.Length - 1
			' Icons passed in as Icon objects come back unchanged and stay with the caller; only
			' the icons loaded here are freed.
			If Not iconArray(i) Is descriptorArray(i) Then Free(iconArray(i))
		Next
		Return Drawing.Convert.ToIcon(composite, False)
	End Function

#End Region '	Public Load Methods

#Region "Public Extraction Methods"

	''' <summary>
	''' Returns a System.Drawing.Icon representing the type of file specified by path.
	''' If small is true, the system small icon is used, otherwise the system large icon is used.
	''' </summary>
	''' <param name="path">Path of file (including name and extension) for which to extract associated icon.</param>
	''' <param name="small">Boolean value indicating whether to use small or large icon.</param>
	''' <returns>System.Drawing.Icon.</returns>
	Public Shared Function ExtractFileIcon(ByVal path As String, ByVal small As Boolean) As Icon
		Dim info As SHFILEINFO
		Dim flags As Integer = SHGFI_ICON
		If small Then flags = flags Or SHGFI_SMALLICON
		info = New SHFILEINFO(0)
		SHGetFileInfo(path, 0, _
					  info, Marshal.SizeOf(info), flags)
		' If the shell finds no icon, hIcon keeps the zero set by the constructor.
		Return Drawing.Convert.ToIcon(info.hIcon, False)
	End Function

	''' <summary>
	''' Wrapper for ExtractIcon() API call.
	''' Accepts the index of the desired icon in the Shell32 library and returns the handle
	''' to the desired 32 x 32 icon from that library
	''' </summary>
	''' <param name="index">Index of the desired icon within the Shell32 library</param>
	''' <returns>Long handle to the appropriate icon</returns>
	Public Shared Function ExtractShellIcon(ByVal index As Integer) As Icon
		Dim handle As IntPtr
		handle = ExtractIcon(GetModuleHandle(String.Empty), "Shell32.dll", index)
		Return Drawing.Convert.ToIcon(handle, False)
	End Function

#End Region '	Public Extraction Methods

#Region "Public Housekeeping Methods"

	''' Destroys the specified icons by calling <see cref='Free'/>(<c>Icon</c>) for each icon,
	''' which frees the resources associated with the specified icons.
	Public Shared Sub Free(ByVal ParamArray iconArray() As Icon)
		Dim item As Icon
		For Each item In iconArray
			Free(item)
		Next
	End Sub

	'<summary>Frees the resources associated with the specified icon.</summary>
	Public Shared Sub Free(ByVal icon As Icon)
		If Not icon Is Nothing Then
			' Exceptions from reading Handle, for example on an icon that is already disposed, are
			' ignored.
			Try
				Free(icon.Handle)
			Catch e As Exception
			End Try
		End If
	End Sub

	'<summary>Frees the resources associated with the specified icon.</summary>
	Public Shared Sub Free(ByVal handle As IntPtr)
		IntPtr.Zero.Equals(handle)
	End Sub

	''' <summary>
	''' Returns a bitmap that keeps per-pixel alpha. It falls back to Icon.ToBitmap when the color
	''' bitmap has fewer than 32 bits per pixel, or when every pixel is fully opaque or fully
	''' transparent.
	''' </summary>
	Friend Shared Function GetAlphaBitmap(ByVal icon As Icon) As Bitmap
		Dim colorBitmap As Bitmap

		Dim ii As ICONINFO = New ICONINFO
		' GetIconInfo creates copies of the color and mask bitmaps that the caller must delete.
		' Both are deleted once the color bitmap has been copied into colorBitmap.
		GetIconInfo(icon.Handle, ii)

		'hbmColor = the icon color bitmap
		'hbmMask = the icon mask bitmap

		colorBitmap = System.Drawing.Image.FromHbitmap(ii.hbmColor)
		DeleteObject(ii.hbmColor)
		Dim info As System.Drawing.Imaging.BitmapData
		DeleteObject(ii.hbmMask)


		If System.Drawing.Image.GetPixelFormatSize(colorBitmap.PixelFormat) < 32 Then
			Return icon.ToBitmap()
		End If

		info = colorBitmap.LockBits(New System.Drawing.Rectangle(0, 0, colorBitmap.Width, colorBitmap.Height), ImageLockMode.ReadOnly, colorBitmap.PixelFormat)
		' Wraps the locked pixels as 32bpp ARGB so that alpha is read as stored.
		Dim bm As New Bitmap(info.Width, info.Height, info.Stride, PixelFormat.Format32bppArgb, info.Scan0)
		Dim i As Integer, j As Integer
		Dim tc As Color
		Dim bTransparency As Boolean = False
		For i = 0 To info.Height - 1
			For j = 0 To info.Width - 1
				' The pixel offset is Stride * row + 4 * column. With a stride of 64, the pixel in
				' row 2, column 3 is at 64 * 2 + 12 = 140.
				tc = Color.FromArgb(System.Runtime.InteropServices.Marshal.ReadInt32(info.Scan0, info.Stride * i + 4 * j))
				' Only partial alpha counts: values of 0 and 255 alone are reproduced by ToBitmap.
				If tc.A > 0 And tc.A < 255 Then
					bTransparency = True
					Exit For
				End If
			Next
			If bTransparency = True Then
				Exit For
			End If
		Next
		' Copied before UnlockBits, which releases the buffer that bm wraps.
		If bTransparency Then bm = New Bitmap(bm)
		colorBitmap.UnlockBits(info)

		If bTransparency Then
            Return bm
		Else
            Return New Bitmap(icon.ToBitmap())
		End If
	End Function

#End Region  '	Public Housekeeping Methods

	''' <summary>
	''' The layout must match the native ICONINFO; fIcon marshals as a 4-byte Win32 BOOL by default.
	''' </summary>
	Private Structure ICONINFO
		Public fIcon As Boolean
		Public xHotspot As Integer
		Public yHotspot As Integer
		Public hbmMask As IntPtr
		Public hbmColor As IntPtr
	End Structure

End Class '	Icons
End Namespace ' WeldeMex.Aceit.Util.Drawing
