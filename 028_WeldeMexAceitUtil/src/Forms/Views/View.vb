' Builds Windows Forms layouts from nested View objects, each of which places standard controls
' inside an IViewContainer it is given once through Render. A parent view adopts children through
' AddView, derives its minimum size from theirs, and can stack them in ViewContainerPanel strips
' with CreateViewPanels, where each strip renders its view before being added to the container.
' Views can also be linked to peers through Link or CrosslinkViews, and those peers are later
' found by type and caption with GetLinkedView. The Create methods must run after Render, because
' they read the container's controls and the working area captured at render time. ViewChanged
' notifications can be held back with DisableEvents and then raised once by EnableEvents.
Option Compare Text

Imports System.Reflection

Namespace Forms.Views
  '''-----------------------------------------------------------------------------------------------
  ''' <summary>   Base class for views that lay out controls in a container. </summary>
  '''-----------------------------------------------------------------------------------------------
  Public Class View
#Region "Members"
    '
    ' Constants
    '
    Protected Const GENERIC_HEIGHT As Integer = 24
    Protected Const CHECKBOX_HEIGHT As Integer = 24
    Protected Const RADIOBUTTON_HEIGHT As Integer = 24
    Protected Const LABEL_HEIGHT As Integer = 24
    Protected Const ICONBUTTON_HEIGHT As Integer = 24
    Protected Const ICONBUTTON_WIDTH As Integer = 24
    Protected Const STANDARD_PADDING As Integer = 16
    ''' <summary>
    ''' Derived paddings: 16 / 2 gives a half padding of 8 and 16 / 4 gives a quarter padding of 4.
    ''' </summary>
    Protected Const HALF_PADDING As Integer = STANDARD_PADDING / 2
    Protected Const QUARTER_PADDING As Integer = STANDARD_PADDING / 4
    Protected Const INDENT_PADDING As Integer = 16
    Protected Const OPTIONTEXT_PADDING As Integer = 20
    Protected Const DATAGRID_ROWHEIGHT As Integer = 15
    '
    ' Shared Fields
    '
    Protected Shared ReadOnly COMBOBOX_HEIGHT As Integer = GetControlDefaultHeight(GetType(ComboBox))
    ''' <summary>
    ''' These heights and COMBOBOX_HEIGHT are read once, when the type is first used, from freshly
    ''' created controls of each kind; if a type is not a Control the height comes out as 0.
    ''' </summary>
    Protected Shared ReadOnly UPDOWN_HEIGHT As Integer = GetControlDefaultHeight(GetType(NumericUpDown))
    Protected Shared ReadOnly TEXTBOX_HEIGHT As Integer = GetControlDefaultHeight(GetType(TextBox))
    Protected Shared ReadOnly BUTTON_HEIGHT As Integer = GetControlDefaultHeight(GetType(Button))
    '
    ' Properties
    '
    Public Shared Property DefaultWidth() As Integer
      Get
        ' The value is stored per application under the current method, and 256 is returned when
        ' nothing has been stored. StandardWidth and so the minimum width of a leaf view come from
        ' it.
        Return Environment.Application.GetProperty(Of Integer)(MethodBase.GetCurrentMethod, 256, Nothing)
      End Get
      Set(ByVal Value As Integer)
        Environment.Application.SetProperty(Of Integer)(MethodBase.GetCurrentMethod, Value, Nothing)
      End Set
    End Property
    Public Shared Property DefaultBottomPadding() As Integer
      Get
        ' Defaults to QUARTER_PADDING * 2 = 8, which StandardHeight adds to GENERIC_HEIGHT to give
        ' 24 + 8 = 32.
        Return Environment.Application.GetProperty(Of Integer)(MethodBase.GetCurrentMethod, QUARTER_PADDING * 2, Nothing)
      End Get
      Set(ByVal Value As Integer)
        Call Environment.Application.SetProperty(Of Integer)(MethodBase.GetCurrentMethod, Value, Nothing)
      End Set
    End Property
    Public Shared Property DefaultLeftAlign() As AlignEnum
      Get
        ' Each new view copies this default into its own LeftAlign when it is constructed, so
        ' changing it later does not affect views that already exist.
        Return Environment.Application.GetProperty(Of AlignEnum)(MethodBase.GetCurrentMethod, AlignEnum.Column, Nothing)
      End Get
      Set(ByVal Value As AlignEnum)
        Call Environment.Application.SetProperty(Of AlignEnum)(MethodBase.GetCurrentMethod, Value, Nothing)
      End Set
    End Property
    Public Shared Property DefaultRightAnchor() As Boolean
      Get
        ' GetAnchor reads this when a caller passes TriState.Default for the right edge, so it
        ' decides whether text boxes, combo boxes and similar controls stretch with the container.
        Return Environment.Application.GetProperty(Of Boolean)(MethodBase.GetCurrentMethod, True, Nothing)
      End Get
      Set(ByVal Value As Boolean)
        Call Environment.Application.SetProperty(Of Boolean)(MethodBase.GetCurrentMethod, Value, Nothing)
      End Set
    End Property
    '
    ' Enums
    '
    Public Enum AlignEnum
      ''' <summary>
      ''' The negative members act as named markers, while the positive members are pixel indents:
      ''' 16, 32 and 48 for Indent, Indent2 and Indent3.
      ''' </summary>
      Label = (-2)
      Column = (-1)
      None = (0)
      Indent = (INDENT_PADDING)
      Indent2 = (2 * INDENT_PADDING)
      Indent3 = (3 * INDENT_PADDING)
    End Enum
    Public Enum ModeEnum
      Container = (0)
      Composite = (1)
    End Enum
    '
    ' Events
    '
    Public Delegate Sub ViewChangedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised through ViewChange and EnableEvents, which hold the event back while events are
    ''' disabled.
    ''' </summary>
    Public Event ViewChanged As ViewChangedEventHandler
    '
    ' Fields
    '
    Private mContainer As IViewContainer
    ''' <summary>
    ''' Captured from the container once in Render and never refreshed, so every Create default
    ''' position and width is based on the container's working area at that moment.
    ''' </summary>
    Private mWorkingArea As Rectangle
    ''' <summary>
    ''' Holds the caption only until Render; after that the container's Text is the single source,
    ''' and this field is set to Nothing.
    ''' </summary>
    Private mCaption As String
    Private mAreEventsEnabled As Boolean = True
    ''' <summary>
    ''' Set when a change is reported while events are disabled, so EnableEvents knows it has one
    ''' pending ViewChanged event to raise.
    ''' </summary>
    Private mHasViewChanged As Boolean = False
    Private mIsActive As Boolean = False
    Private mVisible As Boolean = True
    Private mEnabled As Boolean = True
    '
    ' Fields
    '
    Private mViews As New List(Of View)
    ''' <summary>
    ''' Peer views registered through Link, kept separate from mViews, which holds owned children; a
    ''' view appears here at most once, and never the view itself.
    ''' </summary>
    Private mLinkedViews As New List(Of View)
    ''' <summary>
    ''' Set only by AddView on the parent, and a view that already has a parent cannot be adopted
    ''' again.
    ''' </summary>
    Private mParent As View
    '
    ' Alignment
    '
    Private mLeftAlign As AlignEnum = View.DefaultLeftAlign
    '
    ' Structures
    '
    Public Structure MinMax
      Public Min As Decimal
      Public Max As Decimal
      Public Increment As Decimal
      Public Decimals As Integer
      ''' <summary>
      ''' The short form gives whole-number steps: MinMax(0, 100) means 0 to 100 in steps of 1 with
      ''' no decimals.
      ''' </summary>
      Public Sub New(ByVal min As Decimal, ByVal max As Decimal)
        Me.Min = min
        Me.Max = max
        Increment = 1
        Decimals = 0
      End Sub
      Public Sub New(ByVal min As Decimal, ByVal max As Decimal, ByVal increment As Decimal, ByVal decimals As Integer)
        Me.Min = min
        Me.Max = max
        Me.Increment = increment
        Me.Decimals = decimals
      End Sub
    End Structure
#End Region
#Region "Static Methods"
    ''' <summary>
    ''' Adds padding only when some text was measured, so the result is the measured height plus
    ''' padding, for example 15 + 4 = 19, and 0 for empty text.
    ''' </summary>
    Public Shared Function GetTextHeight(ByVal container As Object, ByVal text As String, ByVal width As Integer, ByVal padding As Integer) As Integer
      Dim height As Integer = GetTextHeight(container, text, width)
      If (height > 0) Then
        Return height + padding
      End If
    End Function
    ''' <summary>
    ''' Measures with the container's font wrapped to the given width. When container is not a
    ''' Control, a temporary Panel supplies the graphics and default font and is disposed
    ''' afterwards, while a Control passed in is left alone. Empty or Nothing text skips measuring
    ''' and returns 0, because with Option Compare Text Nothing compares equal to String.Empty.
    ''' </summary>
    Public Shared Function GetTextHeight(ByVal container As Object, ByVal text As String, ByVal width As Integer) As Integer
      If (text <> String.Empty) Then
        Dim control As Control
        If TypeOf container Is Control Then
          control = container
        Else
          control = New Panel
        End If
        Dim graphics As Graphics
        Try
          graphics = control.CreateGraphics
          ' MeasureString returns a Single, which is rounded to Integer on return.
          Return graphics.MeasureString(text, control.Font, width).Height
        Finally
          graphics.Dispose()
          If (Not control Is container) Then
            control.Dispose()
          End If
        End Try
      End If
    End Function
    Public Shared Function GetTextWidth(ByVal container As Object, ByVal text As String, ByVal padding As Integer) As Integer
      Return GetTextWidth(container, text, padding, 0)
    End Function
    ''' <summary>
    ''' A positive maximum caps the padded width: text measuring 80 with padding 20 and maximum 90
    ''' gives 90, and with maximum 0 it gives 100. Empty text returns maximum itself, so the create
    ''' methods that pass the remaining space as maximum give an empty-text control the full
    ''' remaining width.
    ''' </summary>
    Public Shared Function GetTextWidth(ByVal container As Object, ByVal text As String, ByVal padding As Integer, ByVal maximum As Integer) As Integer
      Dim width As Integer = GetTextWidth(container, text)
      If ((width > 0) AndAlso (maximum > 0)) Then
        Return Math.Min(width + padding, maximum)
      ElseIf (width > 0) Then
        Return width + padding
      Else
        Return maximum
      End If
    End Function
    ''' <summary>
    ''' Returns the widest measured text plus padding once, for example widths 60 and 90 with
    ''' padding 8 give 98; if every text is empty, or none is given, the result is 0 and no padding
    ''' is added.
    ''' </summary>
    Public Shared Function GetTextWidth(ByVal container As Object, ByVal padding As Integer, ByVal ParamArray texts() As String) As Integer
      Dim width As Integer = 0
      For Each text As String In texts
        width = Math.Max(width, GetTextWidth(container, text))
      Next
      If (width > 0) Then
        Return width + padding
      End If
    End Function
    ''' <summary>
    ''' Same measuring path as GetTextHeight, but unwrapped, so the result is the width of the text
    ''' on a single line.
    ''' </summary>
    Public Shared Function GetTextWidth(ByVal container As Object, ByVal text As String) As Integer
      If (text <> String.Empty) Then
        Dim control As Control
        If TypeOf container Is Control Then
          control = container
        Else
          control = New Panel
        End If
        Dim graphics As Graphics
        Try
          graphics = control.CreateGraphics
          Return graphics.MeasureString(text, control.Font).Width
        Finally
          graphics.Dispose()
          If (Not control Is container) Then
            control.Dispose()
          End If
        End Try
      End If
    End Function
    ''' <summary>
    ''' Builds a run of spaces whose measured width reaches at least the given pixel width, for
    ''' example to line up text that follows it. If a single "." already reaches the width, the loop
    ''' never runs and Nothing is returned.
    ''' </summary>
    Public Shared Function GetTextPadding(ByVal container As Object, ByVal width As Integer) As String
      Dim control As Control
      If TypeOf container Is Control Then
        control = container
      Else
        control = New Panel
      End If
      Dim padding As String
      Dim graphics As Graphics
      Try
        graphics = control.CreateGraphics
        ' A "." is appended while measuring so that the trailing spaces count, because GDI+
        ' MeasureString leaves trailing spaces out by default; the loop stops as soon as padding
        ' plus the dot reaches width.
        Do While CInt(graphics.MeasureString(padding & ".", control.Font).Width) < width
          padding &= " "
        Loop
        Return padding
      Finally
        graphics.Dispose()
        If (Not control Is container) Then
          control.Dispose()
        End If
      End Try
    End Function
    ''' <summary>
    ''' Creates a throwaway instance only to read its default Height; types that are not controls
    ''' fall through and give 0.
    ''' </summary>
    Private Shared Function GetControlDefaultHeight(ByVal controlType As Type) As Integer
      Dim control As Object = Activator.CreateInstance(controlType)
      If TypeOf control Is Control Then
        Return DirectCast(control, Control).Height
      End If
    End Function
    ''' <summary>
    ''' Passes every view the whole array, and Link skips a view's own entry, so each view ends up
    ''' linked to all of the others.
    ''' </summary>
    Public Shared Sub CrosslinkViews(ByVal ParamArray views() As View)
      For Each view As View In views
        view.Link(views)
      Next
    End Sub
    ''' <summary>
    ''' Views listed in excluded are linked only to the common set, while every other view gets the
    ''' combined array. For example, with excluded {A} and common {B, C}, A links to B and C, while
    ''' B links to A and C. The Nothing check lets excluded be omitted.
    ''' </summary>
    Public Shared Sub CrosslinkViews(ByVal excluded() As View, ByVal ParamArray common() As View)
      Dim views() As View = Array.Combine(Of View)(common, excluded)
      For Each view As View In views
        If ((Not excluded Is Nothing) AndAlso System.Array.IndexOf(excluded, view) >= 0) Then
          view.Link(common)
        Else
          view.Link(views)
        End If
      Next
    End Sub
#End Region
#Region "Constructors/Destructors"
    Protected Sub New()
    End Sub
    Public Sub New(ByVal caption As String)
      mCaption = caption
    End Sub
    ''' <summary>
    ''' Children passed here go through AddView, so any that already belong to another view are
    ''' quietly skipped.
    ''' </summary>
    Public Sub New(ByVal caption As String, ByVal ParamArray views() As View)
      MyClass.New(caption)
      Call AddViews(views)
    End Sub
#End Region
#Region "Properties"
    Public ReadOnly Property Container() As IViewContainer
      Get
        Return mContainer
      End Get
    End Property
    ''' <summary>
    ''' Before Render this reads and writes the stored caption, and after Render it goes straight to
    ''' the container's Text, which Render filled from the stored caption.
    ''' </summary>
    Public Property Caption() As String
      Get
        If (Not mContainer Is Nothing) Then
          Return mContainer.Text
        Else
          Return mCaption
        End If
      End Get
      Set(ByVal Value As String)
        If (Not mContainer Is Nothing) Then
          mContainer.Text = Value
        Else
          mCaption = Value
        End If
      End Set
    End Property
    Public Overridable Property IsActive() As Boolean
      Get
        Return mIsActive
      End Get
      Set(ByVal Value As Boolean)
        mIsActive = Value
      End Set
    End Property
    Public Overridable Property Visible() As Boolean
      Get
        Return mVisible
      End Get
      Set(ByVal Value As Boolean)
        mVisible = Value
        ' Before changing visibility, makes sure this view's container control is in the parent's
        ' container, adding it if needed. This needs a parent that has already been rendered.
        If ((TypeOf Me.Container Is Control) AndAlso (Not Me.Parent.Container.Controls.Contains(DirectCast(Me.Container, Control)))) Then
          Me.Parent.Container.Controls.Add(DirectCast(Me.Container, Control))
        End If
        If (Not Me.Container Is Nothing) Then
          Me.Container.Visible = Value
        End If
      End Set
    End Property
    ''' <summary>
    ''' The value is pushed down through all child views recursively. Controls copy Enabled only
    ''' when they are created, so controls that already exist are not changed here.
    ''' </summary>
    Public Overridable Property Enabled() As Boolean
      Get
        Return mEnabled
      End Get
      Set(ByVal Value As Boolean)
        mEnabled = Value
        For Each view As View In Me.Views
          view.Enabled = Value
        Next
      End Set
    End Property
    ''' <summary>
    ''' Overridable; the CreateEnumeratedComboBox, CreateStandardPanel, CreateNumericTextBox and
    ''' CreateDataGridView families read this property instead of the field, so an override changes
    ''' their defaults but not those of the other Create methods.
    ''' </summary>
    Public Overridable ReadOnly Property WorkingArea() As Rectangle
      Get
        Return mWorkingArea
      End Get
    End Property
    Public Property LeftAlign() As AlignEnum
      Get
        Return mLeftAlign
      End Get
      Set(ByVal Value As AlignEnum)
        mLeftAlign = Value
      End Set
    End Property
    Public Overridable ReadOnly Property AnchorBottom() As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overridable ReadOnly Property AnchorRight() As Boolean
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' True if any child, at any depth, can take focus. A view without children falls through to
    ''' the default False.
    ''' </summary>
    Public Overridable ReadOnly Property CanFocus() As Boolean
      Get
        For Each view As View In mViews
          If (view.CanFocus) Then
            Return True
          End If
        Next
      End Get
    End Property
    ''' <summary>
    ''' Returns a copy, so callers cannot add to or remove from the children list; AddView is the
    ''' only way in.
    ''' </summary>
    Public ReadOnly Property Views() As View()
      Get
        Return mViews.ToArray
      End Get
    End Property
    Public ReadOnly Property Parent() As View
      Get
        Return mParent
      End Get
    End Property
    Public ReadOnly Property AreEventsEnabled() As Boolean
      Get
        Return mAreEventsEnabled
      End Get
    End Property
    Public ReadOnly Property HasViewChanged() As Boolean
      Get
        Return mHasViewChanged
      End Get
    End Property
    ''' <summary>
    ''' Overridable sizes used only for leaf views in GetMinimumSize; with the defaults they give
    ''' 256 by 32.
    ''' </summary>
    Protected Overridable ReadOnly Property StandardWidth() As Integer
      Get
        Return DefaultWidth
      End Get
    End Property
    Protected Overridable ReadOnly Property StandardHeight() As Integer
      Get
        Return GENERIC_HEIGHT + DefaultBottomPadding
      End Get
    End Property
    Public ReadOnly Property LinkedViews() As View()
      Get
        Return mLinkedViews.ToArray
      End Get
    End Property
#End Region
#Region "Methods"
    '
    ' Sizing Methods
    '
    Public Overridable Function GetMinimumSize() As Size
      ' A leaf view asks for its standard size. A composite uses its widest child and the sum of
      ' the children's heights, so children of 256x32 and 200x50 give 256x82.
      If (Me.Views.Length = 0) Then
        Return New Size(StandardWidth, StandardHeight)
      End If
      Dim size As New Size(0, 0)
      Dim vSize As Size
      For Each view As View In Me.Views
        vSize = view.GetMinimumSize()
        size = New Size(Math.Max(size.Width, vSize.Width), size.Height + vSize.Height)
      Next
      Return size
    End Function
    ''' <summary>
    ''' Zeroes each dimension the view anchors to, because an anchored edge stretches with the
    ''' container. With AnchorRight True by default, a default view requests width 0 and its minimum
    ''' height; a view that also anchors the bottom requests height 0, which CreateViewPanel then
    ''' uses as the panel height.
    ''' </summary>
    Public Overridable Function GetRequestedSize() As Size
      Dim requestedSize As Size = GetMinimumSize()
      If (AnchorBottom) Then
        requestedSize.Height = 0
      End If
      If (AnchorRight) Then
        requestedSize.Width = 0
      End If
      Return requestedSize
    End Function
    '
    ' Other Methods
    '
    Public Overridable Sub Render(ByVal container As IViewContainer)
      ' A Nothing container is ignored, so Render can be retried later. A second real container
      ' throws, because the working area, caption and any controls already created are tied to the
      ' first one.
      If (Not container Is Nothing) Then
        If (mContainer Is Nothing) Then
          mContainer = container
          '
          ' Set size vars
          '
          mWorkingArea = mContainer.GetWorkingArea
          ' Moves a pending caption onto the container and clears the field, so the Caption
          ' property reads from the container from now on.
          If (mCaption IsNot Nothing) Then
            mContainer.Text = mCaption
            mCaption = Nothing
          End If
        Else
          Throw New InvalidOperationException("The view is already rendered")
        End If
      End If
    End Sub
    Public Overridable Sub Validate()
      '
      ' Do nothing
      '
    End Sub
    Public Overridable Sub Refresh()
      '
      ' Do nothing
      '
    End Sub
    ''' <summary>
    ''' Links are made recursively to child views first, then to this view. Each view is added only
    ''' if it is not Me, not Nothing and not already linked, and OnViewLinking is then given the
    ''' chance to act on it. NotSupportedException and InvalidOperationException from a child or
    ''' from OnViewLinking are ignored, so one refusal does not stop the remaining views. Returns
    ''' True if any child or any OnViewLinking call returned True, and False for an empty or Nothing
    ''' array.
    ''' </summary>
    Public Overridable Function Link(ByVal ParamArray views() As View) As Boolean
      If ((views Is Nothing) OrElse (views.Length = 0)) Then
        Return False
      End If
      Dim result As Boolean = False
      '
      ' Resursively link to children
      '
      If (mViews.Count > 0) Then
        For Each view As View In mViews
          Try
            If (view.Link(views)) Then
              result = True
            End If
          Catch ex As NotSupportedException
          Catch ex As InvalidOperationException
          End Try
        Next
      End If
      '
      ' Add the views to the list
      '
      For Each view As View In views
        Try
          '
          ' Check that:
          ' 1. the view is not itself
          ' 2. the view is not null
          ' 3. the view is not already linked
          '
          If ((view IsNot Me) AndAlso (view IsNot Nothing) AndAlso (Not mLinkedViews.Contains(view))) Then
            ' The view is recorded before OnViewLinking runs, so it stays linked even if that hook
            ' throws one of the ignored exceptions.
            Call mLinkedViews.Add(view)
            '
            ' Check with the methods which call this one for custom add processing
            '
            If (OnViewLinking(view)) Then
              result = True
            End If
          End If
        Catch ex As NotSupportedException
        Catch ex As InvalidOperationException
        End Try
      Next
      Return result
    End Function
    ''' <summary>
    ''' Passing Nothing as the caption matches the first linked view of type T, because with Option
    ''' Compare Text Nothing equals String.Empty in the caption check.
    ''' </summary>
    Public Function GetLinkedView(Of T As View)() As T
      Return GetLinkedView(Of T)(Nothing, False)
    End Function
    Public Function GetLinkedView(Of T As View)(ByVal caption As String) As T
      Return GetLinkedView(Of T)(caption, False)
    End Function
    ''' <summary>
    ''' Captions are tried in the order given, and the first one that finds a view wins; if none
    ''' finds one, Nothing is returned.
    ''' </summary>
    Public Function GetLinkedView(Of T As View)(ByVal ParamArray captions() As String) As T
      Dim view As T
      For Each caption As String In captions
        view = GetLinkedView(Of T)(caption, False)
        If (Not view Is Nothing) Then
          Return view
        End If
      Next
    End Function
    ''' <summary>
    ''' Views are searched in the order they were linked, and the first view of type T that passes a
    ''' test is returned. With exactMatch, an equal caption passes, and equality here ignores case
    ''' under Option Compare Text. An empty caption passes any view. Otherwise the view's caption
    ''' must start with the given text. Nothing is returned when no view qualifies.
    ''' </summary>
    Public Function GetLinkedView(Of T As View)(ByVal caption As String, ByVal exactMatch As Boolean) As T
      For Each view As View In mLinkedViews
        If (TypeOf view Is T) Then
          If (exactMatch AndAlso (view.Caption = caption)) Then
            Return view
          ElseIf (caption = String.Empty) Then
            Return view
          ElseIf ((Not view.Caption Is Nothing) AndAlso (view.Caption.StartsWith(caption))) Then
            Return view
          End If
        End If
      Next
    End Function
    '
    ' Focus Methods
    '
    Public Overridable Sub SetFocus()
      ' Hands focus to the first child, in order, that reports CanFocus, which then recurses the
      ' same way; a view with no focusable child does nothing.
      Dim view As View
      For Each view In mViews
        If (view.CanFocus) Then
          view.SetFocus()
          Exit Sub
        End If
      Next
    End Sub
    '
    ' Private Methods
    '
    Protected Overridable Function OnViewLinking(ByVal view As View) As Boolean
      '
      ' Do nothing
      '
    End Function
    ''' <summary>
    ''' Only a view that has no parent is adopted, and the view is returned only then; a Nothing
    ''' view or one already owned elsewhere gives Nothing and the lists are left as they were.
    ''' </summary>
    Protected Function AddView(ByVal view As View) As View
      If ((Not view Is Nothing) AndAlso (view.mParent Is Nothing)) Then
        mViews.Add(view)
        view.mParent = Me
        Return view
      End If
    End Function
    Protected Function AddViews(ByVal ParamArray views() As View) As View
      If (Not views Is Nothing) Then
        For Each view As View In views
          Call AddView(view)
        Next
      End If
    End Function
    '
    ' Create Methods (Predominantly just a set of macros used to add items to the view)
    '
    Protected Sub SetToolTip(ByVal control As Control, ByVal caption As String)
      ' Does nothing before Render or when the container has no tooltip provider, so it is safe to
      ' call during construction of the controls.
      If ((Not mContainer Is Nothing) AndAlso (Not mContainer.ToolTipProvider Is Nothing)) Then
        mContainer.ToolTipProvider.SetToolTip(control, caption)
      End If
    End Sub
    '
    ' RadioButton
    '
    Protected Function CreateRadioButton(ByVal text As String) As RadioButton
      ' The short forms default top and left to the working area's top-left corner.
      Return CreateRadioButton(text, mWorkingArea.Top, mWorkingArea.Left)
    End Function
    Protected Function CreateRadioButton(ByVal text As String, ByVal top As Integer) As RadioButton
      Return CreateRadioButton(text, top, mWorkingArea.Left)
    End Function
    Protected Function CreateRadioButton(ByVal text As String, ByVal top As Integer, ByVal left As Integer) As RadioButton
      ' Width is the text width plus OPTIONTEXT_PADDING (20 for the round mark), capped at the
      ' space left to the working area's right edge. With a working area at left 8 and width 240,
      ' a button at left 24 has 224 left, so text measuring 100 gives 120; empty text gives the
      ' full 224.
      Return CreateRadioButton(text, top, left, GetTextWidth(Container, text, OPTIONTEXT_PADDING, mWorkingArea.Width - (left - mWorkingArea.Left)))
    End Function
    Protected Function CreateRadioButton(ByVal text As String, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As RadioButton
      Dim content As New RadioButton
      With content
        .Enabled = Me.Enabled
        .Anchor = GetAnchor(TriState.False, TriState.False)
        .Size = New Size(width, CHECKBOX_HEIGHT)
        .Location = New Point(left, top)
        .Text = text
      End With
      mContainer.Controls.Add(content)
      Return content
    End Function
    '
    ' CheckBox
    '
    Protected Function CreateCheckBox(ByVal text As String) As CheckBox
      Return CreateCheckBox(text, mWorkingArea.Top, mWorkingArea.Left)
    End Function
    Protected Function CreateCheckBox(ByVal text As String, ByVal top As Integer) As CheckBox
      Return CreateCheckBox(text, top, mWorkingArea.Left)
    End Function
    Protected Function CreateCheckBox(ByVal text As String, ByVal top As Integer, ByVal left As Integer) As CheckBox
      ' Like the radio button, but padding is added before Math.Min, so empty text gives a width
      ' of 20 instead of the full remaining space. For example, text measuring 100 with 224 left
      ' gives 120.
      Return CreateCheckBox(text, top, left, Math.Min(GetTextWidth(Container, text) + OPTIONTEXT_PADDING, mWorkingArea.Width - (left - mWorkingArea.Left)))
    End Function
    Protected Function CreateCheckBox(ByVal text As String, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As CheckBox
      Dim content As New CheckBox
      With content
        .Enabled = Me.Enabled
        .Anchor = GetAnchor(TriState.False, TriState.False)
        .Size = New Size(width, CHECKBOX_HEIGHT)
        .Location = New Point(left, top)
        .Text = text
      End With
      mContainer.Controls.Add(content)
      Return content
    End Function
    '
    ' TextBox
    '
    Protected Function CreateTextBox() As TextBox
      Return CreateTextBox(String.Empty, mWorkingArea.Top, mWorkingArea.Left, mWorkingArea.Width)
    End Function
    Protected Function CreateTextBox(ByVal text As String) As TextBox
      Return CreateTextBox(text, mWorkingArea.Top, mWorkingArea.Left)
    End Function
    Protected Function CreateTextBox(ByVal text As String, ByVal top As Integer) As TextBox
      Return CreateTextBox(text, top, mWorkingArea.Left)
    End Function
    Protected Function CreateTextBox(ByVal text As String, ByVal top As Integer, ByVal left As Integer) As TextBox
      ' Width is the measured text without padding, capped at the space left to the right edge, so
      ' an empty text box spans all of that space.
      Return CreateTextBox(mContainer.Controls, text, top, left, GetTextWidth(Container, text, 0, mWorkingArea.Width - (left - mWorkingArea.Left)))
    End Function
    Protected Function CreateTextBox(ByVal text As String, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As TextBox
      Return CreateTextBox(mContainer.Controls, text, top, left, width)
    End Function
    Protected Function CreateTextBox(ByVal text As String, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer, ByVal height As Integer) As TextBox
      Return CreateTextBox(mContainer.Controls, text, top, left, width, height)
    End Function
    Protected Function CreateTextBox(ByVal controls As Control.ControlCollection, ByVal text As String, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As TextBox
      Return CreateTextBox(controls, text, top, left, width, TEXTBOX_HEIGHT)
    End Function
    Protected Function CreateTextBox(ByVal controls As Control.ControlCollection, ByVal text As String, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer, ByVal height As Integer) As TextBox
      Dim content As New TextBox
      With content
        .Enabled = Me.Enabled
        ' A single-line TextBox keeps the height set by its font, so any requested height above
        ' TEXTBOX_HEIGHT switches on Multiline so that the taller size takes effect.
        .Multiline = (height > TEXTBOX_HEIGHT)
        .Anchor = GetAnchor(TriState.False)
        .Size = New Size(width, height)
        .Location = New Point(left, top)
        .Text = text
      End With
      controls.Add(content)
      Return content
    End Function
    '
    ' ComboBox
    '
    Protected Function CreateComboBox() As AssociativeComboBox
      ' Combo boxes default to the full working width, or when given a left they stretch from it
      ' to the working area's right edge, instead of sizing to text.
      Return CreateComboBox(mContainer.Controls, Nothing, mWorkingArea.Top, mWorkingArea.Left, mWorkingArea.Width)
    End Function
    Protected Function CreateComboBox(ByVal textDelegate As Strings.StringConversionDelegate) As AssociativeComboBox
      Return CreateComboBox(mContainer.Controls, textDelegate, mWorkingArea.Top, mWorkingArea.Left, mWorkingArea.Width)
    End Function
    Protected Function CreateComboBox(ByVal textDelegate As Strings.StringConversionDelegate, ByVal top As Integer) As AssociativeComboBox
      Return CreateComboBox(mContainer.Controls, textDelegate, top, mWorkingArea.Left, mWorkingArea.Width)
    End Function
    Protected Function CreateComboBox(ByVal textDelegate As Strings.StringConversionDelegate, ByVal top As Integer, ByVal left As Integer) As AssociativeComboBox
      Return CreateComboBox(mContainer.Controls, textDelegate, top, left, mWorkingArea.Right - left)
    End Function
    Protected Function CreateComboBox(ByVal textDelegate As Strings.StringConversionDelegate, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As AssociativeComboBox
      Return CreateComboBox(mContainer.Controls, textDelegate, top, left, width)
    End Function
    Protected Function CreateComboBox(ByVal controls As Control.ControlCollection, ByVal textDelegate As Strings.StringConversionDelegate, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As AssociativeComboBox
      Dim content As New AssociativeComboBox(textDelegate)
      With content
        .Enabled = Me.Enabled
        .Anchor = GetAnchor(TriState.False)
        .Size = New Size(width, COMBOBOX_HEIGHT)
        .Location = New Point(left, top)
        ' DropDownList only allows picking from the items, without typed text.
        .DropDownStyle = ComboBoxStyle.DropDownList
        .ItemHeight = 13
      End With
      controls.Add(content)
      Return content
    End Function
    '
    ' NumericUpDown
    '
    Protected Function CreateNumericUpDown() As NumericUpDownEx
      Return CreateNumericUpDown(mWorkingArea.Top, mWorkingArea.Left, mWorkingArea.Width)
    End Function
    Protected Function CreateNumericUpDown(ByVal limits As MinMax) As NumericUpDownEx
      Return CreateNumericUpDown(limits, mWorkingArea.Top, mWorkingArea.Left, mWorkingArea.Width)
    End Function
    Protected Function CreateNumericUpDown(ByVal top As Integer) As NumericUpDownEx
      Return CreateNumericUpDown(top, mWorkingArea.Left, mWorkingArea.Width)
    End Function
    Protected Function CreateNumericUpDown(ByVal limits As MinMax, ByVal top As Integer) As NumericUpDownEx
      Return CreateNumericUpDown(limits, top, mWorkingArea.Left, mWorkingArea.Width)
    End Function
    Protected Function CreateNumericUpDown(ByVal top As Integer, ByVal left As Integer) As NumericUpDownEx
      Return CreateNumericUpDown(top, left, mWorkingArea.Right - left)
    End Function
    Protected Function CreateNumericUpDown(ByVal limits As MinMax, ByVal top As Integer, ByVal left As Integer) As NumericUpDownEx
      Return CreateNumericUpDown(limits, top, left, mWorkingArea.Right - left)
    End Function
    Protected Function CreateNumericUpDown(ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As NumericUpDownEx
      ' Without limits, an up-down gets MinMax(0, 100): 0 to 100 in whole steps.
      Return CreateNumericUpDown(New MinMax(0, 100), top, left, width)
    End Function
    Protected Function CreateNumericUpDown(ByVal limits As MinMax, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As NumericUpDownEx
      Dim content As New NumericUpDownEx
      With content
        .Enabled = Me.Enabled
        .Anchor = GetAnchor(TriState.False)
        .Size = New Size(width, UPDOWN_HEIGHT)
        .Location = New Point(left, top)
        .Minimum = limits.Min
        .Maximum = limits.Max
        .Increment = limits.Increment
        .DecimalPlaces = limits.Decimals
        .ResetText()
      End With
      mContainer.Controls.Add(content)
      Return content
    End Function
    '
    ' Label
    '
    Protected Function CreateLabel(ByVal text As String) As Label
      Return CreateLabel(mContainer.Controls, text, mWorkingArea.Top, mWorkingArea.Left)
    End Function
    Protected Function CreateLabel(ByVal text As String, ByVal top As Integer) As Label
      Return CreateLabel(mContainer.Controls, text, top, mWorkingArea.Left)
    End Function
    Protected Function CreateLabel(ByVal text As String, ByVal top As Integer, ByVal left As Integer) As Label
      Return CreateLabel(mContainer.Controls, text, top, left)
    End Function
    Protected Function CreateLabel(ByVal controls As Control.ControlCollection, ByVal text As String, ByVal top As Integer, ByVal left As Integer) As Label
      ' Width is the text width plus QUARTER_PADDING (4), capped at the space left to the right
      ' edge; empty text takes all of that space.
      Return CreateLabel(controls, text, top, left, GetTextWidth(Container, text, QUARTER_PADDING, mWorkingArea.Width - (left - mWorkingArea.Left)))
    End Function
    Protected Function CreateLabel(ByVal text As String, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As Label
      Return CreateLabel(mContainer.Controls, text, top, left, width)
    End Function
    Protected Function CreateLabel(ByVal controls As Control.ControlCollection, ByVal text As String, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As Label
      Dim content As New Label
      With content
        .Enabled = Me.Enabled
        .Anchor = GetAnchor(TriState.False, TriState.False)
        ' The height is the text height wrapped to the chosen width, but at least LABEL_HEIGHT, so
        ' long text that wraps gives a taller label and short text still gets 24.
        .Size = New Size(width, Math.Max(GetTextHeight(Container, text, width), LABEL_HEIGHT))
        .Location = New Point(left, top)
        .Text = text
        .TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      End With
      controls.Add(content)
      Return content
    End Function
    '
    ' Button
    '
    Protected Function CreateIconButton(ByVal image As Image, ByVal anchor As System.Windows.Forms.AnchorStyles) As Button
      Return CreateIconButton(image, anchor, mWorkingArea.Top, mWorkingArea.Left)
    End Function
    Protected Function CreateIconButton(ByVal image As Image, ByVal anchor As System.Windows.Forms.AnchorStyles, ByVal top As Integer) As Button
      Return CreateIconButton(image, anchor, top, mWorkingArea.Left)
    End Function
    ''' <summary>
    ''' Icon buttons are a fixed 24x24, and unlike the other controls they take their anchor from
    ''' the caller instead of GetAnchor.
    ''' </summary>
    Protected Function CreateIconButton(ByVal image As Image, ByVal anchor As System.Windows.Forms.AnchorStyles, ByVal top As Integer, ByVal left As Integer) As Button
      Dim content As New Button
      With content
        .Enabled = Me.Enabled
        .Anchor = anchor
        .Size = New Size(ICONBUTTON_WIDTH, ICONBUTTON_HEIGHT)
        .Location = New Point(left, top)
        .Image = image
        .Enabled = False
      End With
      mContainer.Controls.Add(content)
      Return content
    End Function
    '
    ' EnumeratedComboBox
    '
    Protected Function CreateEnumeratedComboBox(Of E)(ByVal allowEmptySelection As Boolean, ByVal textDelegate As Strings.StringConversionDelegate) As EnumeratedComboBox(Of E)
      ' These overloads read the Container and WorkingArea properties instead of the fields, so a
      ' subclass that overrides WorkingArea moves these defaults too.
      Return CreateEnumeratedComboBox(Of E)(Container.Controls, allowEmptySelection, textDelegate, WorkingArea.Top, WorkingArea.Left, WorkingArea.Width)
    End Function
    Protected Function CreateEnumeratedComboBox(Of E)(ByVal allowEmptySelection As Boolean, ByVal textDelegate As Strings.StringConversionDelegate, ByVal top As Integer) As EnumeratedComboBox(Of E)
      Return CreateEnumeratedComboBox(Of E)(Container.Controls, allowEmptySelection, textDelegate, top, WorkingArea.Left, WorkingArea.Width)
    End Function
    Protected Function CreateEnumeratedComboBox(Of E)(ByVal allowEmptySelection As Boolean, ByVal textDelegate As Strings.StringConversionDelegate, ByVal top As Integer, ByVal left As Integer) As EnumeratedComboBox(Of E)
      Return CreateEnumeratedComboBox(Of E)(Container.Controls, allowEmptySelection, textDelegate, top, left, WorkingArea.Right - left)
    End Function
    Protected Function CreateEnumeratedComboBox(Of E)(ByVal allowEmptySelection As Boolean, ByVal textDelegate As Strings.StringConversionDelegate, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As EnumeratedComboBox(Of E)
      Return CreateEnumeratedComboBox(Of E)(Container.Controls, allowEmptySelection, textDelegate, top, left, width)
    End Function
    Protected Function CreateEnumeratedComboBox(Of E)(ByVal controls As Control.ControlCollection, ByVal allowEmptySelection As Boolean, ByVal textDelegate As Strings.StringConversionDelegate, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As EnumeratedComboBox(Of E)
      Dim content As New EnumeratedComboBox(Of E)(allowEmptySelection, textDelegate)
      With content
        .Enabled = Me.Enabled
        .Anchor = GetAnchor(TriState.False)
        .Size = New Size(width, COMBOBOX_HEIGHT)
        .Location = New Point(left, top)
      End With
      controls.Add(content)
      Return content
    End Function
    '
    ' Special Containers
    '
    Protected Function CreateStandardPanel(ByVal controls As Control.ControlCollection, ByVal top As Integer) As Panel
      ' The panel fills the rest of the working area below top: for a working area at top 8 with
      ' height 200, a panel at top 58 gets 200 - 50 = 150.
      Return CreateStandardPanel(controls, top, WorkingArea.Left, WorkingArea.Width, WorkingArea.Height - (top - WorkingArea.Top))
    End Function
    Protected Function CreateStandardPanel(ByVal controls As Control.ControlCollection, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As Panel
      Return CreateStandardPanel(controls, top, left, width, WorkingArea.Bottom - top)
    End Function
    Protected Function CreateStandardPanel(ByVal controls As Control.ControlCollection, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer, ByVal height As Integer) As Panel
      Dim panel As New Panel
      With panel
        .Location = New Point(left, top)
        .Size = New Size(width, height)
        ' Standard panels are anchored on all four sides, so they grow and shrink with the
        ' container.
        .Anchor = GetAnchor(TriState.True, TriState.True)
      End With
      controls.Add(panel)
      Return panel
    End Function
    '
    ' View Panels
    '
    Protected Function CreateViewPanels(ByVal container As IViewContainer, ByVal ParamArray views() As View) As ViewContainerPanel()
      ' Stacks one panel per view down the given container, starting at the container's
      ' working-area top and placing each panel at the previous panel's bottom. For example,
      ' heights 32 and 82 from top 8 give panels at 8 and 40. Nothing for views gives an empty
      ' array.
      Dim panels As New List(Of ViewContainerPanel)
      If (Not views Is Nothing) Then
        Dim top As Integer = container.GetWorkingArea.Top
        Dim panel As ViewContainerPanel
        For Each view As View In views
          panel = CreateViewPanel(container, view, top)
          panels.Add(panel)
          top = panel.Bottom
        Next
      End If
      Return panels.ToArray
    End Function
    Protected Function CreateViewPanel(ByVal container As IViewContainer, ByVal view As View, ByVal top As Integer) As ViewContainerPanel
      Dim workingArea As Rectangle = container.GetWorkingArea
      Dim requestedSize As Size = view.GetRequestedSize()
      '
      ' Create the container
      '
      Dim panel As New ViewContainerPanel(container)
      With panel
        .Location = New Point(workingArea.Left, top)
        ' The panel always spans the full working width, and only the requested height is used; a
        ' view anchored at the bottom requests height 0 and relies on its bottom anchor to
        ' stretch.
        .Size = New Size(workingArea.Width, requestedSize.Height)
        ' The panel is anchored according to the view's own AnchorBottom and AnchorRight. The view
        ' is then rendered into the panel before the panel joins the container, so its controls
        ' are laid out against the panel's working area.
        .Anchor = GetAnchor(Convert.ToTriState(view.AnchorBottom), Convert.ToTriState(view.AnchorRight))
      End With
      '
      ' Render the view
      '
      view.Render(panel)
      '
      ' Add container to list
      '
      container.Controls.Add(panel)
      '
      ' Done
      '
      Return panel
    End Function
    '
    ' NumericTextBox
    '
    Protected Function CreateNumericTextBox() As NumericTextBox
      ' Without limits, a numeric text box defaults to MinMax(0, 100) across the full working
      ' width; with limits, the width runs from left to the working area's right edge.
      Return CreateNumericTextBox(New MinMax(0, 100), WorkingArea.Top, WorkingArea.Left, WorkingArea.Width)
    End Function
    Protected Function CreateNumericTextBox(ByVal limits As MinMax) As NumericTextBox
      Return CreateNumericTextBox(limits, WorkingArea.Top, WorkingArea.Left)
    End Function
    Protected Function CreateNumericTextBox(ByVal limits As MinMax, ByVal top As Integer) As NumericTextBox
      Return CreateNumericTextBox(limits, top, WorkingArea.Left)
    End Function
    Protected Function CreateNumericTextBox(ByVal limits As MinMax, ByVal top As Integer, ByVal left As Integer) As NumericTextBox
      Return CreateNumericTextBox(Container.Controls, limits, top, left, WorkingArea.Right - left)
    End Function
    Protected Function CreateNumericTextBox(ByVal limits As MinMax, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As NumericTextBox
      Return CreateNumericTextBox(Container.Controls, limits, top, left, width)
    End Function
    Protected Function CreateNumericTextBox(ByVal limits As MinMax, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer, ByVal height As Integer) As NumericTextBox
      Return CreateNumericTextBox(Container.Controls, limits, top, left, width, height)
    End Function
    Protected Function CreateNumericTextBox(ByVal controls As Control.ControlCollection, ByVal limits As MinMax, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer) As NumericTextBox
      Return CreateNumericTextBox(controls, limits, top, left, width, TEXTBOX_HEIGHT)
    End Function
    Protected Function CreateNumericTextBox(ByVal controls As Control.ControlCollection, ByVal limits As MinMax, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer, ByVal height As Integer) As NumericTextBox
      Dim content As New NumericTextBox()
      With content
        .Enabled = Me.Enabled
        .Multiline = (height > TEXTBOX_HEIGHT)
        .Anchor = GetAnchor(TriState.False)
        .Size = New Size(width, height)
        .Location = New Point(left, top)
        .Minimum = limits.Min
        .Maximum = limits.Max
      End With
      controls.Add(content)
      Return content
    End Function
    '
    ' DataGridView
    '
    Protected Function CreateDataGridView() As DataGridView
      ' By default the grid fills the whole working area, and it is anchored top, left and bottom,
      ' with the right side following DefaultRightAnchor.
      Return CreateDataGridView(Container.Controls, WorkingArea.Top, WorkingArea.Left, WorkingArea.Width, WorkingArea.Height)
    End Function
    Protected Function CreateDataGridView(ByVal controls As Control.ControlCollection, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer, ByVal height As Integer) As DataGridView
      Dim content As New DataGridView
      With content
        .Enabled = Me.Enabled
        .Anchor = GetAnchor(TriState.True)
        .Size = New Size(width, height)
        .Location = New Point(left, top)
        ' The row template only shapes rows added after this point, so the 15-pixel height applies
        ' to every row the grid creates later.
        .RowTemplate.Height = DATAGRID_ROWHEIGHT
        .GridColor = System.Drawing.Color.LightGray
      End With
      controls.Add(content)
      Return content
    End Function
    '
    ' Events
    '
    Protected Sub ViewChange()
      ' While events are disabled, any number of changes collapse into one pending flag, and
      ' EnableEvents raises a single ViewChanged for them.
      If (mAreEventsEnabled) Then
        RaiseEvent ViewChanged(Me, New EventArgs())
        mHasViewChanged = False
      Else
        mHasViewChanged = True
      End If
    End Sub
    ''' <summary>
    ''' Returns True only to the caller that actually switched events off, and falls through to
    ''' False if they were already off. A nested caller can use this to leave re-enabling to whoever
    ''' disabled them first.
    ''' </summary>
    Protected Function DisableEvents() As Boolean
      If (mAreEventsEnabled) Then
        mAreEventsEnabled = False
        Return True
      End If
    End Function
    ''' <summary>
    ''' Turns events back on unconditionally, then raises the single held-back ViewChanged if a
    ''' change was recorded while they were off.
    ''' </summary>
    Protected Sub EnableEvents()
      mAreEventsEnabled = True
      If (mHasViewChanged) Then
        RaiseEvent ViewChanged(Me, New EventArgs())
        mHasViewChanged = False
      End If
    End Sub
    '
    ' Anchoring
    '
    Private Function GetAnchor(Optional ByVal bottom As TriState = TriState.Default, Optional ByVal right As TriState = TriState.Default) As AnchorStyles
      ' Top and Left are always set. Bottom is added only on an explicit True, while Right is
      ' added on True, or on Default when DefaultRightAnchor is set. With the defaults,
      ' GetAnchor(TriState.False) gives Top, Left and Right, and GetAnchor(TriState.False,
      ' TriState.False) gives only Top and Left.
      Dim anchor As AnchorStyles = AnchorStyles.Top Or AnchorStyles.Left
      If (bottom = TriState.True) Then
        anchor = anchor Or AnchorStyles.Bottom
      End If
      If ((right = TriState.True) OrElse ((right = TriState.Default) AndAlso (DefaultRightAnchor))) Then
        anchor = anchor Or AnchorStyles.Right
      End If
      Return anchor
    End Function
#End Region
  End Class
End Namespace
