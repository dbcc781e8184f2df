Imports System.Windows.Forms
Imports WeldeMex.Aceit.Util.Forms

Namespace UtilSuite

    ' Controls of Util.Forms, most used without showing a window.
    Public Class FormsTests

        ''' <summary>
        ''' Item type whose only data is a name. The tests compare objects with Assert.Same, so they
        ''' check that the box returns the item object itself and not just matching text.
        ''' </summary>
        Private Class Estimate
            Public ReadOnly Name As String
            Public Sub New(ByVal name As String)
                Me.Name = name
            End Sub
        End Class

        <Fact>
        Public Sub SelectsAComboBoxItemByTheTextItsDelegateShows()
            Dim radar As New Estimate("Radar"), sonar As New Estimate("Sonar")
            ' The delegate turns each item into the text the box shows, and text typed into the
            ' box is matched against that same text.
            Using box As New AssociativeComboBox(Function(item) DirectCast(item, Estimate).Name)
                box.Refill(New Estimate() {radar, sonar}, False)

                ' The lowercase "sonar" must still select the item shown as "Sonar", so the test
                ' expects a match that ignores case.
                box.Text = "sonar"
                Assert.Same(sonar, box.Item)

                ' Refill with no arguments must keep the item that is already selected.
                box.Refill()
                Assert.Same(sonar, box.Item)
            End Using
        End Sub

        <Fact>
        Public Sub HidesThePanelOfAPlainItem()
            Dim radar As New Estimate("Radar"), sonar As New Estimate("Sonar")
            Using list As New TogglePanelList(Of Estimate)(Nothing)
                list.Add(radar)
                list.Add(sonar)

                ' Once radar is hidden, sonar must sit one PanelGap from the top, where radar was,
                ' so a hidden panel takes up no space in the layout.
                list.Hide(radar, True)
                Assert.Equal(PanelListItemBase.VisibilityEnum.Hide, list.Panel(radar).CurrentVisibility)
                Assert.Equal(PanelListBase.PanelGap, list.Panel(sonar).Top)
            End Using
        End Sub

        <Fact>
        Public Sub AnItemAddedBelowAHiddenOneTakesItsPlace()
            Using list As New TogglePanelList(Of String)(Nothing)
                ' Add returns the panel created for the item, and the test later uses its Bottom
                ' to work out where the next panel should go.
                Dim first = list.Add("Radar")
                Dim hidden = list.Add("Sonar")
                list.Hide("Sonar", True)

                ' Sonar is hidden, so Lidar goes one gap under Radar's panel: Top = first.Bottom +
                ' PanelGap.
                Dim added = list.Add("Lidar")
                Assert.Equal(first.Bottom + PanelListBase.PanelGap, added.Top)

                ' Showing Sonar again must move the panel below it, so Lidar then sits one gap
                ' under Sonar's panel.
                list.Show("Sonar", True)
                Assert.Equal(hidden.Bottom + PanelListBase.PanelGap, added.Top)
            End Using
        End Sub

        <Fact>
        Public Sub ItemsWithoutTheSortColumnCompareEqual()
            ' The comparer sorts on column 1, the second column. Items a and b hold only column 0,
            ' while c holds "12" in column 1.
            Dim comparer As New ListViewComparer With {.Column = 1, .Order = SortOrder.Ascending}
            Dim a As New ListViewItem("Radar"), b As New ListViewItem("Sonar")
            Dim c As New ListViewItem(New String() {"Lidar", "12"})

            ' Neither a nor b has the sort column, so both orders give 0. An item without the
            ' column sorts before one that has it, giving -1 and 1 against c.
            Assert.Equal(0, comparer.Compare(a, b))
            Assert.Equal(0, comparer.Compare(b, a))
            Assert.Equal(-1, comparer.Compare(a, c))
            Assert.Equal(1, comparer.Compare(c, a))
        End Sub

        <Fact>
        Public Sub AnInputBoxOpensWhereItIsPlaced()
            Dim shown As System.Drawing.Point
            ' InputBox blocks until its dialog closes, so this Windows Forms timer closes the
            ' dialog from inside the dialog's own modal message loop, about 200 ms after it opens.
            Using closer As New Timer() With {.Interval = 200}
                AddHandler closer.Tick, Sub()
                                            Dim forms = Application.OpenForms
                                            If forms.Count > 0 Then
                                                ' The newest open form is taken to be the input
                                                ' dialog. Its location is recorded before Close,
                                                ' because closing it lets InputBox return.
                                                shown = forms(forms.Count - 1).Location
                                                forms(forms.Count - 1).Close()
                                            End If
                                        End Sub
                ' The timer must be started before InputBox is called, since no code after the
                ' call runs while the dialog is open.
                closer.Start()
                InputDialog.InputBox("Name of the estimate:", "Input", "Radar", New System.Drawing.Point(123, 234))
            End Using
            ' The dialog's location, read while it was open, must equal the point passed to
            ' InputBox, here 123 across and 234 down.
            Assert.Equal(New System.Drawing.Point(123, 234), shown)
        End Sub

    End Class

End Namespace
