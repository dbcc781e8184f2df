Option Compare Text

Imports System.Drawing
Imports System.Windows.Forms

Namespace Forms.Views

''' <summary>Manages a collection of views on a view container</summary>
Public Class ViewCollection
	Implements ICollection

	'*
	'* OWNED AND INHERITED MEMBERS
	'*
	Private mOwner As IViewContainer
	''' <summary>
	''' Lists only views added directly to the owner. Nested views are laid out but never listed, so
	''' Count and the enumerator see top-level views only.
	''' </summary>
	Private mInnerList As New ArrayList


	'*
	'* CONSTRUCTOR
	'*
	Public Sub New(ByVal container As IViewContainer)
		'* Validate
		If container Is Nothing Then
			Throw New ArgumentNullException("container")
		ElseIf Not TypeOf container Is Control Then
			' SetWorkingArea only resizes Control instances, so an owner that is not a control
			' would never grow to fit its views.
			Throw New ArgumentException("container must be a control")
		End If

		'* Own values
		mOwner = container
	End Sub


	'*
	'* PROPERTIES
	'*
	''' <summary>Gets all views in the collection</summary>
	Public ReadOnly Property Count() As Integer Implements ICollection.Count
		Get
			Return mInnerList.Count
		End Get
	End Property


	''' <summary>Gets the view at the specified index</summary>
	''' <param name="index">The index of the view</param>
	Default Public ReadOnly Property Item(ByVal index As Integer) As View
		Get
			Return mInnerList(index)
		End Get
	End Property


	''' <summary>Returns whether or not this collection is syncronized</summary>
	Private ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
		Get
			Return mInnerList.IsSynchronized
		End Get
	End Property


	''' <summary>Returns an object to syncronize the collection</summary>
	Private ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
		Get
			Return mInnerList.SyncRoot
		End Get
	End Property


	'*
	'* PUBLIC METHODS
	'*
	''' <summary>Adds the view to the collection</summary>
	''' <param name="view">The view to add</param>
	Public Sub Add(ByVal view As View)
		'* Render
		Me.Add(view, Nothing, 0)
	End Sub


	''' <summary>Adds the views to the collection</summary>
	''' <param name="views">The views to add</param>
	Public Overloads Sub AddRange(ByVal ParamArray views() As View)
		Me.AddRange(views, Nothing, 0)
	End Sub


	''' <summary>Adds the views to the collection</summary>
	''' <param name="views">The views to add</param>
	Public Overloads Sub AddRange(ByVal views As ICollection)
		Me.AddRange(views, Nothing, 0)
	End Sub


	''' <summary>Gets an enumerator</summary>
	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		Return mInnerList.GetEnumerator
	End Function


	'*
	'* PRIVATE METHODS
	'*
	''' <summary>Adds the view to the collection</summary>
	''' <param name="view">The view to add</param>
	''' <param name="owner">The owner of the view</param>
	Private Sub Add(ByVal view As View, ByVal owner As IViewContainer, ByVal indent As Integer)
		'* Validate
		If view Is Nothing Then Return

		'* Get the default owner
		If owner Is Nothing Then
			owner = mOwner
		End If

		'* Add to list of owned (rather than inherited) views
		If owner Is mOwner Then
			mInnerList.Add(view)
		End If


		'*
		'* GET AREAS
		'*
		'* Get available area
		Dim available As Rectangle = owner.GetWorkingArea

		'* Get used area (adjusted for min size and requested size)
		Dim used As Rectangle = GetUsedArea(owner)


		'*
		'* CREATE AND POSITION CONTAINER
		'*
		'* Get location
		Dim x As Integer = available.Left

		'* Create under mOwner
		Dim container As Control
		If owner Is mOwner Then
			' Top-level views get a group. Nested views get a labeled panel when they have a
			' caption, and that panel takes the indent itself; otherwise they get a plain panel
			' shifted right by the indent.
			container = New ViewContainerGroup(owner)

			'* Position under owner
		ElseIf view.Caption IsNot Nothing Then
			container = New ViewContainerLabeledPanel(owner, indent)

			'* Set location
		Else
			container = New ViewContainerPanel(owner)

			'* Adjust for indent
			x += indent
		End If

		'* Position (below last container, to the bottom of the area, and to the width of the area)
		container.Location = New Point(x, used.Bottom + Math.IIf(used.Height > 0, 8, 0))
		' Width loses the indent and height runs to the bottom of the available area. Example:
		' Left 10, Width 300 and indent 40 give x 50 and width 260. The 8-pixel gap above applies
		' only once something is already laid out.
		container.Size = New Size(available.Width - (x - available.Left), available.Bottom - container.Top)


		'*
		'* SIZE CONTAINER
		'*
		'* Adjust for min size
		Dim workingArea As IViewContainer = container
		Dim area As Rectangle = workingArea.GetWorkingArea
		Dim min As Size = view.GetMinimumSize
		If area.Height < min.Height Then area.Height = min.Height
		If area.Width < min.Width Then area.Width = min.Width

		'* Adjust for requested size
		Dim requested As Size = view.GetRequestedSize
		' A requested size wins whenever it is at least the minimum, even if it is smaller than
		' the available space. Example: with min 50, requested 30 keeps at least 50, while
		' requested 80 gives 80.
		If min.Height <= requested.Height Then area.Height = requested.Height
		If min.Width <= requested.Width Then area.Width = requested.Width

		'* Set size
		SetWorkingArea(workingArea, area, True, True)


		'*
		'* RENDER
		'*
		'* Add container to owner
		If view.Visible Then
			' Hidden views still get a container, render and add their children, but take no space
			' because the container is never attached.
			owner.Controls.Add(container)
		End If

		'* Adjust for the newly added control
		SetWorkingArea(owner, GetUsedArea(owner), True, False)


		'*
		'* Adjust for the newly added container
		'*
		If owner IsNot mOwner Then
			'* Set anchor top left
			Dim anchor As AnchorStyles = owner.Anchor
			' The owner is pinned top-left while mOwner grows, so its own anchors don't stretch or
			' move it; its anchor is restored afterwards.
			owner.Anchor = AnchorStyles.Top Or AnchorStyles.Left

			'* Adjust dimensions
			SetWorkingArea(mOwner, GetUsedArea(mOwner), True, False)

			'* Set anchor
			owner.Anchor = anchor
		End If

		'* Set anchor
		container.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
		If view.AnchorBottom Then
			container.Anchor = container.Anchor Or AnchorStyles.Bottom
		End If


		'*
		'* POPULATE
		'*
		'* Render
		view.Render(workingArea)

		'* Add child views
		Me.AddRange(view.Views, workingArea)
	End Sub


	''' <summary>Adds the collection of views to the collection</summary>
	''' <param name="views">The views to add</param>
	''' <param name="owner">The owner of the view</param>
	Private Overloads Sub AddRange(ByVal views As ICollection, ByVal owner As IViewContainer)
		'* If mOwner, do not automatically adjust for column widths.  This container will be the parent, rather than an actual view.
		If owner Is Nothing OrElse owner Is mOwner Then
			Me.AddRange(views, owner, 0)

			'* Non-mOwner
		Else
			'* Start with no indent
			Dim indent As Integer = 0

			'* Check for items in the collection
			If views IsNot Nothing AndAlso views.Count > 0 Then
				'* Find the maximum column width
				For Each AView As View In views
					' Column-aligned siblings share the widest of their caption widths as one
					' indent, so their contents line up.
					If AView IsNot Nothing AndAlso AView.LeftAlign = View.AlignEnum.Column Then
						indent = System.Math.Max(indent, View.GetTextWidth(owner, AView.Caption, 4))
					End If
				Next

				'* Add
				For Each AView As View In views
					If AView IsNot Nothing Then
						If AView.LeftAlign = View.AlignEnum.Column Then
							Me.Add(AView, owner, indent)

						ElseIf AView.LeftAlign = View.AlignEnum.Label Then
							Me.Add(AView, owner, View.GetTextWidth(owner, AView.Caption, 4))

						ElseIf CInt(AView.LeftAlign) > 0 Then
							' Any other positive LeftAlign value is taken as a pixel indent; zero
							' or negative means no indent.
							Me.Add(AView, owner, CInt(AView.LeftAlign))

						Else
							Me.Add(AView, owner, 0)
						End If
					End If
				Next
			End If
		End If
	End Sub


	''' <summary>Adds the collection of views to the collection</summary>
	''' <param name="views">The views to add</param>
	''' <param name="owner">The owner of the views</param>
	Private Overloads Sub AddRange(ByVal views As ICollection, ByVal owner As IViewContainer, ByVal labelWidth As Integer)
		'* Check for items in the collection
		If views IsNot Nothing AndAlso views.Count > 0 Then
			'* Add
			For Each AView As View In views
				If AView IsNot Nothing Then
					Me.Add(AView, owner, labelWidth)
				End If
			Next
		End If
	End Sub


	Private Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
		Me.mInnerList.CopyTo(array, index)
	End Sub


	''' <summary>
	''' Moves and resizes the control by the gap between its working area and proposedArea. Each
	''' delta is clamped: with canShrink False, a proposed height of 80 against 100 changes nothing,
	''' while 120 adds 20. Containers that are not controls are left alone.
	''' </summary>
	Private Shared Sub SetWorkingArea(ByVal container As IViewContainer, ByVal proposedArea As Rectangle, ByVal canGrow As Boolean, ByVal canShrink As Boolean)
		If TypeOf (container) Is Control Then
			Dim max As Integer = Math.IIf(canGrow, Integer.MaxValue, 0)
			Dim min As Integer = Math.IIf(canShrink, Integer.MinValue, 0)
			Dim better As Rectangle = container.GetWorkingArea
			Dim target As Control = container
			With target
				.SuspendLayout()
				.Top += Math.LimitRange(proposedArea.Top - better.Top, min, max)
				.Left += Math.LimitRange(proposedArea.Left - better.Left, min, max)
				.Width += Math.LimitRange(proposedArea.Width - better.Width, min, max)
				.Height += Math.LimitRange(proposedArea.Height - better.Height, min, max)
				.ResumeLayout()
			End With
		End If
	End Sub


	Private Shared Function GetAnchors(ByVal container As Object) As Dictionary(Of Control, AnchorStyles)
		If TypeOf container Is Control Then
			Dim parent As Control = container
			Dim result As New Dictionary(Of Control, AnchorStyles)
			For Each ctrl As Control In parent.Controls
				result(ctrl) = ctrl.Anchor
			Next
			Return result
		End If
	End Function


	Private Shared Sub SetAnchors(ByVal container As Object, ByVal anchors As Dictionary(Of Control, AnchorStyles))
		If TypeOf container Is Control Then
			Dim parent As Control = container
			For Each ctrl As Control In parent.Controls
				If anchors.ContainsKey(ctrl) Then ctrl.Anchor = anchors(ctrl)
			Next
		End If
	End Sub


	Private Shared Sub SetAnchors(ByVal container As Object, ByVal anchor As AnchorStyles)
		If TypeOf container Is Control Then
			Dim parent As Control = container
			For Each ctrl As Control In parent.Controls
				ctrl.Anchor = anchor
			Next
		End If
	End Sub


	''' <summary>
	''' Spans from the working area's origin to the farthest edge of a child that reaches into the
	''' working area (children wholly to its left are skipped). Example: origin (5,5) with
	''' child bottoms at 40 and 70 gives height 65. With no children the size is zero.
	''' </summary>
	Private Shared Function GetUsedArea(ByVal container As IViewContainer) As Rectangle
		Dim area As Rectangle = container.GetWorkingArea
		Dim result As New Rectangle(area.Location, New Size(0, 0))

		'* Compare rectangles
		For Each ctrl As Control In container.Controls
			'* Skip controls lying beside the working area, such as a heading label
			If ctrl.Right <= area.Left Then Continue For
			result.Height = System.Math.Max(result.Bottom, ctrl.Bottom) - result.Top
			result.Width = System.Math.Max(result.Right, ctrl.Right) - result.Left
		Next

		Return result
	End Function

End Class

End Namespace
