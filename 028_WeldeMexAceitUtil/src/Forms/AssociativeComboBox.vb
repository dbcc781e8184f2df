' Keeps a combo box whose visible entries are text while each entry is backed by an arbitrary
' object, turned into text by a replaceable delegate. Refill fills the base Items collection and a
' private object list together, and Clear empties both, so one index names the same entry in each.
' Item, Text and SelectedIndex all rely on that alignment. Text assigned before any items exist is
' parked as a pending selection. The next Refill that restores selection applies it.
Option Compare Text

Imports System.ComponentModel

Namespace Forms
    Public Class AssociativeComboBox
        Inherits ComboBox

        ''' <summary>
        ''' This is never Nothing once the control is constructed, because the TextDelegate setter
        ''' puts GetObjectText in place of Nothing and the constructors always go through that
        ''' setter.
        ''' </summary>
        Private mTextDelegate As Util.Strings.StringConversionDelegate
        ''' <summary>
        ''' Holds the objects behind the displayed entries, index for index with MyBase.Items.
        ''' </summary>
        Private mItemList As List(Of Object) = New List(Of Object)
        ''' <summary>
        ''' Holds text assigned while the list was empty. Text reports it until the next Refill uses
        ''' and clears it.
        ''' </summary>
        Private mPendingSelection As String

        Public Sub New()
            Me.New(Nothing)
        End Sub

        Public Sub New(ByVal textDelegate As Util.Strings.StringConversionDelegate)
            MyBase.New()
            Me.TextDelegate = textDelegate
        End Sub

        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Property TextDelegate() As Util.Strings.StringConversionDelegate
            Get
                Return mTextDelegate
            End Get
            Set(ByVal value As Util.Strings.StringConversionDelegate)
                If value IsNot Nothing Then
                    mTextDelegate = value
                Else
                    mTextDelegate = AddressOf Me.GetObjectText
                End If
            End Set
        End Property

        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides Property Text() As String
            Get
                Dim item As Object = Me.Item
                ' With items present and nothing selected the result is Nothing. The pending text
                ' is shown only while the list is empty.
                If item IsNot Nothing Then
                    Return mTextDelegate(item)
                ElseIf mItemList.Count = 0 Then
                    Return mPendingSelection
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal value As String)
                ' The index is searched among the delegate texts, so with items Red and Blue,
                ' assigning Blue selects index 1. A negative index leaves the selection unchanged,
                ' unless the list is empty; then the value is kept for the next Refill.
                Dim index As Integer = Util.Strings.FindCaseInsensitive(GetItemTexts(), value)
                If 0 <= index AndAlso index < Me.Items.Count Then
                    MyBase.SelectedIndex = index
                ElseIf index >= 0 Then
                    MyBase.SelectedIndex = -1
                ElseIf mItemList.Count = 0 Then
                    mPendingSelection = value
                End If
            End Set
        End Property

        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Property Item() As Object
            Get
                If MyBase.SelectedIndex >= 0 Then
                    Return mItemList(MyBase.SelectedIndex)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal value As Object)
                Dim index As Integer = mItemList.IndexOf(value)
                If 0 <= index AndAlso index < Me.Items.Count Then
                    MyBase.SelectedIndex = index
                ElseIf index >= 0 Then
                    MyBase.SelectedIndex = -1
                End If
            End Set
        End Property

        Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                ' An out-of-range index yields Nothing instead of throwing.
                If index >= 0 AndAlso index < mItemList.Count Then
                    Return mItemList(index)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Clears both collections together so the object list never drifts out of step with the
        ''' displayed entries.
        ''' </summary>
        Public Shadows Sub Clear()
            MyBase.Items.Clear()
            mItemList.Clear()
        End Sub

        Public Overridable Sub Refill()
            Refill(mItemList.ToArray, True)
        End Sub

        Public Overridable Sub Refill(ByVal items As System.Collections.IEnumerable, ByVal restoreSelection As Boolean)
            ' Read before Clear empties the list, because afterwards Text could only return the
            ' pending selection.
            Dim text As String = Me.Text

            Clear()

            Dim item As Object
            If items IsNot Nothing Then
                For Each item In items
                    MyBase.Items.Add(Util.Strings.AutoSelect(mTextDelegate(item), String.Empty))
                    mItemList.Add(item)
                Next
            End If

            ' Reassigning the captured text reselects the entry that has the same text under the
            ' current delegate. The pending value is then dropped whether or not a match was
            ' found.
            If restoreSelection Then Me.Text = text
            mPendingSelection = Nothing
        End Sub

        Public Function IndexOf(ByVal item As Object) As Integer
            Return mItemList.IndexOf(item)
        End Function

        Public Function GetCount() As Integer
            Return mItemList.Count
        End Function

        Public Function GetCount(Of T)() As Integer
            Dim items() As T = Util.Array.GetArray(Of T)(mItemList)

            If items IsNot Nothing Then
                Return items.Length
            Else
                Return 0
            End If
        End Function

        Public Function GetItems() As Object()
            Return mItemList.ToArray
        End Function

        Public Function GetItems(Of T)() As T()
            Return Util.Array.GetArray(Of T)(mItemList)
        End Function

        Private Function GetItemTexts() As List(Of Object)
            Dim texts As List(Of Object) = New List(Of Object)
            For Each entry As Object In mItemList
                texts.Add(mTextDelegate(entry))
            Next
            Return texts
        End Function

        Private Function GetObjectText(ByVal item As Object) As String
            If item IsNot Nothing Then
                Return item.ToString
            Else
                Return Nothing
            End If
        End Function
    End Class
End Namespace
