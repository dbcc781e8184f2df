Imports System

Namespace Collections
	''' <summary>
	''' OwnedCollection
	''' </summary>
	''' <typeparam name="T">T is an indexedObjectBase value </typeparam>
	''' <typeparam name="O">O is a particular class value </typeparam>
	''' <remarks>
	''' <example>Dim instance As OwnedCollection(Of T, O)</example>
	''' </remarks>
    Public Class OwnedCollection(Of T As IndexedObjectBase, O)
        Inherits IndexedReadOnlyCollection(Of T)


#Region " Declarations "

        Private mOwner As O

#End Region


#Region " Create "

        ''' <summary>
		''' Create a OwnedCollection class by passing its owner
		''' </summary>
		''' <param name="owner">owner</param>
		''' <remarks>
		''' <example>Dim instance As OwnedCollection(Of T, O)</example>
		''' </remarks>
        Public Sub New(ByVal owner As O)
            ' The base is built without an owner. This class keeps its own typed owner, which may
            ' not be Nothing.
            MyBase.New()
            If (owner Is Nothing) Then Throw New ArgumentNullException("owner")
            mOwner = owner
        End Sub

        Public ReadOnly Property Owner As O
            Get
                Return mOwner
            End Get
        End Property

#End Region


#Region " Publicly Accessible Routines "

        ''' <summary>
        ''' All public changes go through the protected routines, so a locked collection throws.
        ''' </summary>
        Public Overridable Function Add(ByVal item As T) As Integer
            Return _Add(item)
        End Function

        Public Overridable Sub AddRange(ByVal items() As T)
            _AddRange(items)
        End Sub

        Public Overridable Sub Insert(ByVal index As Integer, ByVal item As T)
            _Insert(index, item)
        End Sub

        Public Overridable Sub RemoveAt(ByVal index As Integer)
            _RemoveAt(index)
        End Sub

        Public Overridable Function Remove(ByVal item As T) As Integer
            Return MyBase._Remove(item)
        End Function

        Public Overridable Function Remove(ByVal key As String) As Integer
            ' Returns the index where the key was found, or a negative value when nothing was
            ' removed.
            Return _Remove(key)
        End Function

        Public Overridable Sub Clear()
            _Clear()
        End Sub

#End Region

    End Class

End Namespace
