Imports System.Drawing
Imports System.Windows.Forms
Namespace Forms

''' <summary>
''' Extends a panel list to support one or more togglable buttons per item.
''' </summary>
Public Class TogglePanelList(Of T)
    Inherits PanelListBase

#Region " Instance Variables "

    ''' <summary> Optional delegate that creates varions instances of TogglePanelButton </summary>
    Private mButtonFactory As TogglePanelButton.ButtonFactoryDelegate

#End Region

#Region " New "

    ''' <summary>
    ''' buttonFactory may be Nothing, and items then get no buttons.
    ''' </summary>
    Public Sub New(buttonFactory As TogglePanelButton.ButtonFactoryDelegate)
        mButtonFactory = buttonFactory
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns list of items actually selected or where any sub-button is checked.
    ''' If a sub-button is visible and checked for an unselected item, then those items are returned also.
    ''' Sub-buttons that are NOT clicky or NOT enabled and checked are ignored; YOU must determine their semantic meaning.
    ''' </summary>
    Public ReadOnly Property SelectedItems As T()
        Get
            Dim result As New List(Of T)

            For Each ListItem As TogglePanelListItem(Of T) In Array.GetArray(Of TogglePanelListItem(Of T))(ListItems)
                ' Items without buttons are always returned, selected or not. Any checked button
                ' also qualifies the item; only Checked is tested, not Visible, Enabled or Clicky.
                If (ListItem.Selected OrElse Not ListItem.HasButtons) Then
                    result.Add(ListItem.Item)
                Else
                    For Each btn As TogglePanelButton In ListItem.Buttons
                        If (btn.Checked) Then
                            result.Add(ListItem.Item)
                            ' Stop at the first checked button so each item is added only once.
                            Exit For
                        End If
                    Next
                End If
            Next

            Return result.ToArray()
        End Get
    End Property


    ''' <summary>
    ''' Returns list of items that match the selected state of keyed buttons.
    ''' Partial matches are seen as failing the match: every button must either be NOT present or checked in the right selected state with at least one matching condition.
    ''' </summary>
    ''' <param name="buttonKey">Button key in sub-button collection.</param>
    ''' <param name="buttonState">Desired state.</param>
    Public ReadOnly Property SelectedItems(ByVal buttonKey As String, ByVal buttonState As Boolean) As T()
        Get
            ' The single key/state pair is wrapped in an array and passed to the ParamArray
            ' overload.
            Return Me.SelectedItems(New KeyValuePair(Of String, Boolean)() {New KeyValuePair(Of String, Boolean)(buttonKey, buttonState)})
        End Get
    End Property

    ''' <summary>
    ''' Returns list of items that match the selected state of keyed buttons.
    ''' Partial matches are seen as failing the match: every button must either be NOT present or checked in the right selected state with at least one matching condition.
    ''' </summary>
    ''' <param name="buttonStates">Array of key/state pairs that satisify the match: every SPECIFIED sub-button must be checked or unchecked, as required.</param>
    Public ReadOnly Property SelectedItems(ByVal ParamArray buttonStates As KeyValuePair(Of String, Boolean)()) As T()
        Get
            Dim result As New List(Of T)

            For Each ListItem As TogglePanelListItem(Of T) In Array.GetArray(Of TogglePanelListItem(Of T))(ListItems)
                Dim condsAreMet As Boolean = True
                ' A Nothing or empty array sets no condition, so every item matches.
                If (buttonStates IsNot Nothing AndAlso buttonStates.Length > 0) Then
                    For Each keyval As KeyValuePair(Of String, Boolean) In buttonStates
                        ' Buttons are looked up by caption, ignoring case, and an item that lacks
                        ' the button passes that condition. Example: with ("A", True), an item
                        ' with no "A" button matches, and one with "A" unchecked does not.
                        Dim btn As TogglePanelButton = ListItem(keyval.Key)
                        If (btn IsNot Nothing) AndAlso (btn.Checked <> keyval.Value) Then
                            condsAreMet = False
                            Exit For
                        End If
                    Next
                End If

                If (condsAreMet) Then
                    result.Add(ListItem.Item)
                End If
            Next

            Return result.ToArray()
        End Get
    End Property

    ''' <summary>
    ''' Return the panel item for a given content item.
    ''' </summary>
    ''' <param name="item">Item in list to search for.</param>
    Public ReadOnly Property Panel(ByVal item As T) As TogglePanelListItem(Of T)
        Get
            ' Items whose type implements IComparable are matched with CompareTo; other items
            ' are matched with Equals. The first panel whose item compares equal wins.
            For Each InfrastructurePanel As TogglePanelListItem(Of T) In Panels
                ' If any entry matches then return its panel
                If (TypeOf (item) Is IComparable) Then
                    If (CType(item, IComparable).CompareTo(InfrastructurePanel.Item) = 0) Then
                        Return InfrastructurePanel
                    End If
                ElseIf Object.Equals(item, InfrastructurePanel.Item) Then
                    Return InfrastructurePanel
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns array of panels for each list item.
    ''' </summary>
    Public ReadOnly Property Panels() As TogglePanelListItem(Of T)()
        Get
            Return Array.GetArray(Of TogglePanelListItem(Of T))(Me.Controls)
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Add a single entry to the list.
    ''' </summary>
    ''' <param name="item">Item instance to add.</param>
    Public Function Add(ByVal item As T) As TogglePanelListItem(Of T)
        ' The factory runs once per item, so it must return new buttons on each call, because
        ' adding a control to a second Controls collection takes it away from the first.
        Dim newItem As New TogglePanelListItem(Of T)(Me, item, mButtonFactory)
        MyBase.Add(newItem)
        Return newItem
    End Function

    ''' <summary>
    ''' Add a list of items in one call.
    ''' </summary>
    ''' <param name="items"></param>
    Public Sub AddRange(ByVal items As T())
        Dim result As New List(Of TogglePanelListItem(Of T))
        ' A Nothing array throws NullReferenceException here. All panels are built first and then
        ' passed in one base AddRange call.
        For Each item As T In items
            result.Add(New TogglePanelListItem(Of T)(Me, item, mButtonFactory))
        Next
        MyBase.AddRange(result.ToArray())
    End Sub

    ''' <summary>
    ''' Hide the specified panel and all of the panels below it making room for the entire list.
    ''' </summary>
    ''' <param name="item">Item in list to hide.</param>
    Public Overloads Sub Hide(ByVal item As T)
        ' Without the immediate flag, the update is not forced at once.
        Me.Hide(item, False)
    End Sub

    ''' <summary>
    ''' Hide the specified panel and all of the panels below it making room for the entire list.
    ''' </summary>
    ''' <param name="item">Item in list to hide.</param>
    ''' <param name="immediate">True to force immediate update; false to schedule update for later.</param>
    Public Overloads Sub Hide(ByVal item As T, ByVal immediate As Boolean)
        ' Panel returns Nothing when no item matches, and that Nothing is passed on unchanged.
        MyBase.Hide(Me.Panel(item), immediate)
    End Sub

    ''' <summary>
    ''' Show the specified panel and all below in the list.
    ''' </summary>
    ''' <param name="item">Item in list to show.</param>
    Public Overloads Sub Show(ByVal item As T)
        Me.Show(item, False)
    End Sub

    ''' <summary>
    ''' Show the specified panel and all below in the list.
    ''' </summary>
    ''' <param name="item">Item in list to show.</param>
    ''' <param name="immediate">True to force immediate update; false to schedule update for later.</param>
    Public Overloads Sub Show(ByVal item As T, ByVal immediate As Boolean)
        MyBase.Show(Me.Panel(item), immediate)
    End Sub

#End Region

End Class
End Namespace
