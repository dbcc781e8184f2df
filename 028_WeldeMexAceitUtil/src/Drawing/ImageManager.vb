Option Compare Text

Imports System.Drawing
Imports System.Windows.Forms

Namespace Drawing

''' Abstraction of image manager that allows images to be associated with
''' enumeration members, which serve as flags that are  bitwise combinations 
''' of all image flags that represent the image.  This enables the image's 
''' appearance to be faithfully reproduced even when a single icon corresponds 
''' to multiple combinations of image flags.
Public Class ImageManager
    Implements IDisposable

    Private mImageList As ImageList
    Private mWidth As Integer
    Private mHeight As Integer

    ''' <summary>
    ''' mImageIndices and mImageFlagsArray are parallel: entry i gives the image index and the flags
    ''' of the i-th image added with flags. Only the first mManagedImageCount entries are used.
    ''' </summary>
    Private mManagedImageCount As Integer
    Private mImageIndices() As Integer
    Private mImageFlagsArray() As Integer

#Region "Constructors"

    Public Sub New()
        Me.New(16, 16, ColorDepth.Depth32Bit)
    End Sub


    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        Me.New(width, height, ColorDepth.Depth32Bit)
    End Sub


    Public Sub New( _
            ByVal width As Integer, _
            ByVal height As Integer, _
            ByVal colorDepth As ColorDepth)
        mWidth = width
        mHeight = height
        mImageList = New ImageList
        mImageList.ColorDepth = colorDepth

        mImageList.ImageSize = New Size(width, height)
        mImageList.TransparentColor = Color.Transparent

        ' The first image in the list is a blank bitmap used as the default
        ' image (unmanaged).
        mImageList.Images.Add(New Bitmap(width, height))
    End Sub


#End Region '	Constructors

#Region "Properties"

    Public ReadOnly Property ImageList() As ImageList
        Get
            Return mImageList
        End Get
    End Property


#End Region '	Properties

#Region "Methods - Public"

    ''' <summary>
    ''' An exact flags match wins at once, so with duplicate flags the first image added wins.
    ''' Otherwise candidates are chosen with [Enum].IsSubset, each replacing the previous best while
    ''' the test against the best's flags holds; combinedFlags starts at 0. With no candidate the
    ''' result is 0, the blank image.
    ''' </summary>
    Public Function GetImageIndex(ByVal flags As Integer) As Integer
        If Not mImageList Is Nothing Then
            Dim combinedFlags As Integer
            Dim combinedIndex As Integer
            Dim imageFlags As Integer
            Dim imageIndex As Integer

            For i As Integer = 0 To mManagedImageCount - 1
                imageFlags = mImageFlagsArray(i)
                imageIndex = mImageIndices(i)
                If imageFlags = flags Then Return imageIndex
                If [Enum].IsSubset(flags, imageFlags) Then
                    If [Enum].IsSubset(imageFlags, combinedFlags) Then
                        combinedFlags = imageFlags
                        combinedIndex = imageIndex
                    End If
                End If
            Next
            Return combinedIndex
        Else
            Throw New ObjectDisposedException(TypeName(Me))
        End If
    End Function

    Public Overloads Function Add(ByVal flags As Integer, ByVal image As Image) As Integer
        If Not mImageList Is Nothing Then
            Dim index As Integer
            index = Add(image)
            If index >= 0 Then
                mManagedImageCount += 1
                Dim i As Integer = mManagedImageCount - 1
                ReDim Preserve mImageIndices(i)
                ReDim Preserve mImageFlagsArray(i)
                ' Count - 1 equals the index that Add(image) returned just above.
                mImageIndices(i) = mImageList.Images.Count - 1
                mImageFlagsArray(i) = flags
            End If
            Return index
        Else
            Throw New ObjectDisposedException(TypeName(Me))
        End If
    End Function


    Public Overloads Function Add(ByVal flags As Integer, ByVal ParamArray imageArray() As Image) As Integer
        Dim composite As Image = Images.GetCompositeBitmap(mWidth, mHeight, imageArray)
        Dim index As Integer = Add(flags, composite)
        ' Once its handle exists the image list keeps a copy; before that it may keep the image
        ' itself, which then stays in use until Dispose.
        If mImageList.HandleCreated Then composite.Dispose()
        Return index
    End Function


    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region '	Methods

#Region "Methods - Protected"

    ''' <summary>
    ''' Every image in the list is disposed, including the blank one at index 0. Setting mImageList
    ''' to Nothing marks the manager as disposed for GetImageIndex and Add.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Dim img As Image

            If Not mImageList Is Nothing Then
                For Each img In mImageList.Images
                    img.Dispose()
                Next
                mImageList.Dispose()
                mImageList = Nothing
                mImageIndices = Nothing
                mImageFlagsArray = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' A null image adds nothing and gives -1. Indices of added images start at 1, since index 0
    ''' holds the blank image.
    ''' </summary>
    Protected Overloads Function Add(ByVal image As Image) As Integer
        If Not image Is Nothing Then
            mImageList.Images.Add(image)
            Return mImageList.Images.Count - 1   '	 Index of newly added image
        End If
        Return -1
    End Function


    Protected Overloads Function Add(ByVal icon As Icon) As Integer
        If Not icon Is Nothing Then
            mImageList.Images.Add(icon)
            Return mImageList.Images.Count - 1   '	 Index of newly added image
        End If
        Return -1
    End Function

#End Region '	Methods - Protected

End Class '  ImageManager

End Namespace ' WeldeMex.Aceit.Util.Drawing
