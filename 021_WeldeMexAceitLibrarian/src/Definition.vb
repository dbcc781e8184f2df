' Holds a keyword and its text content, optionally backed by a source that stores the content as
' ASCII data. Content is read lazily through LoadSource, and the OnLoadingSource override fills
' mContent from the source unless local edits are pending. OnUpdatingSource writes Content back to
' the source. The mIsModified flag decides whether an ordinary load may overwrite the cached text.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Workspace

<Guid("2FE331C3-51CC-4F23-988C-6432F9A2B640")> _
<ComVisible(True)> _
Public Class Definition
  Inherits DataObjectBase
  Implements IUniqueIdentifier, IDefinition

#Region " FIELDS "

  Private mKeyword As String
  Private mContent As String
  ''' <summary>
  ''' Set by the content-taking constructor, by Copy and by any real change through Content, and
  ''' never cleared in this class. While it is set, only a reload replaces mContent.
  ''' </summary>
  Private mIsModified As Boolean

#End Region

#Region " CONSTRUCTORS "

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal definition As Definition)
    MyBase.New()
    Copy(definition)
  End Sub

  Public Sub New(ByVal keyword As String)
    MyBase.New()
    Me.mKeyword = keyword
  End Sub

  ''' <summary>
  ''' The definition is marked modified so that a source attached later cannot replace this content
  ''' on an ordinary load.
  ''' </summary>
  Public Sub New(ByVal keyword As String, ByVal content As String)
    MyBase.New()
    Me.mKeyword = keyword
    Me.mContent = content
    mIsModified = True
  End Sub

  Public Sub New(ByVal keyword As String, ByVal source As SourceBase)
    MyBase.New(source)
    Me.mKeyword = keyword
  End Sub

  Public Sub New(ByVal source As SourceBase)
    MyBase.New(source)
  End Sub

#End Region

#Region " PROPERTIES "

  Public Property Keyword() As String Implements IDefinition.Keyword, IUniqueIdentifier.Value
    Get
      Return mKeyword
    End Get
    Set(ByVal value As String)
      mKeyword = value
    End Set
  End Property

  Public Overrides Property Source() As SourceBase
    Get
      Return MyBase.Source
    End Get

    Set(ByVal value As SourceBase)
      MyBase.Source = value
    End Set
  End Property

  Public Property Content() As String Implements IDefinition.Content
    Get
      LoadSource(False, True)
      Return mContent
    End Get
    Set(ByVal value As String)
      ' The new content is compared with the content read from the source, ordinally, so a
      ' change only in letter case is stored and marks the definition modified. Nothing equals
      ' an empty string.
      If Not String.Equals(If(Content, String.Empty), If(value, String.Empty), StringComparison.Ordinal) Then
        mContent = value
        mIsModified = True
      End If
    End Set
  End Property

  Public Overrides ReadOnly Property IsModified() As Boolean
    Get
      Return mIsModified
    End Get
  End Property

#End Region

#Region " METHODS "

  Public Function Clone() As Definition
    Return New Definition(Me)
  End Function

  ''' <summary>
  ''' Reads the other definition's Content through its getter, so that definition's source is loaded
  ''' first. It then marks this copy modified so that its own source cannot overwrite the copied
  ''' text. Only keyword and content are taken here, and a null argument changes nothing.
  ''' </summary>
  Public Sub Copy(ByVal definition As Definition)
  If definition Is Nothing Then Return
    Me.mKeyword = definition.Keyword
    Me.mContent = definition.Content
    Me.mIsModified = True
  End Sub

#End Region

#Region " SOURCE "

  Protected Overrides Function OnLoadingSource(ByVal reloading As Boolean, ByVal deep As Boolean) As Boolean
    If Source IsNot Nothing AndAlso (reloading OrElse Not mIsModified) Then
      ' Overwrites the cached content with the source data unless it holds unsaved edits and
      ' this is not a reload. mIsModified is not reset here.
      mContent = Source.GetData(TextEncodingEnum.Ascii)
    End If
  End Function

  Protected Overrides Sub OnUpdatingSource()
    If Source IsNot Nothing Then
      ' Content is read through its getter, so an unedited definition first loads from its source
      ' and then writes that same text back.
      Source.SetData(Content, TextEncodingEnum.Ascii)
    End If
  End Sub

#End Region

End Class
