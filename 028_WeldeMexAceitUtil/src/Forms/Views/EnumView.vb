' Lets the user pick a value of E from a drop-down list, from radio buttons, or from check boxes
' whose values are combined with Or as flags. The constructor builds the ordered list of values,
' optionally with a leading zero. Render turns each value into a control whose Tag holds it, and
' Value, Enabled(item) and GetItemControl find controls again through those tags. GetDisplayText
' gives the label in all three forms, and every selection change runs OnValueSelected and then
' ViewChange.
Option Compare Text

Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace Forms.Views
  Partial Public Class EnumView(Of E)
    Inherits View

  #Region " Types "
    Public Enum DisplayAsEnum
      Dropdown
      RadioButtons
      CheckBoxes
    End Enum
  #End Region

  #Region "Data"
    Private mCaption As String
    Private mDisplayAs As DisplayAsEnum
    Private mTextDelegate As StringConversionDelegate
    Private mHorizontal As Boolean
    ''' <summary>
    ''' Container mode is the default for every shorter constructor.
    ''' </summary>
    Private mMode As ModeEnum = ModeEnum.Container

    ''' <summary>
    ''' Gives the caption for the base view: the text itself in Container mode or for a drop-down,
    ''' an empty string for Composite radio buttons or check boxes (Render draws its own label
    ''' then), and Nothing for any other mode.
    ''' </summary>
    Private Shared Function GetCaption(ByVal text As String, ByVal mode As ModeEnum, ByVal displayAs As DisplayAsEnum) As String
      If mode = ModeEnum.Container OrElse displayAs = DisplayAsEnum.Dropdown Then
        Return text
      ElseIf mode = ModeEnum.Composite Then
        Return String.Empty
      End If
      Return Nothing
    End Function

    Private mValues As New List(Of E)
    Private mZeroValueText As String
    Private mEnumCombo As EnumeratedComboBox(Of E)
    ''' <summary>
    ''' One control per entry of mValues, in the same order; Nothing until Render, and never filled
    ''' for a drop-down.
    ''' </summary>
    Private mItemControls() As Control
  #End Region

  #Region "Construction"
    Public Sub New(ByVal caption As String)
      Me.New(caption, Nothing, DisplayAsEnum.Dropdown, TriState.Default, ModeEnum.Container)
    End Sub

    Public Sub New(ByVal caption As String, ByVal displayAs As DisplayAsEnum)
      Me.New(caption, Nothing, displayAs, TriState.Default, ModeEnum.Container)
    End Sub

    Public Sub New(ByVal caption As String, ByVal textDelegate As StringConversionDelegate)
      Me.New(caption, textDelegate, DisplayAsEnum.Dropdown, TriState.Default, ModeEnum.Container)
    End Sub

    Public Sub New(ByVal caption As String, ByVal textDelegate As StringConversionDelegate, ByVal displayAs As DisplayAsEnum)
      Me.New(caption, textDelegate, displayAs, TriState.Default, ModeEnum.Container)
    End Sub

    Public Sub New(ByVal caption As String, ByVal textDelegate As StringConversionDelegate, ByVal displayAs As DisplayAsEnum, ByVal horizontal As TriState)
      Me.New(caption, textDelegate, displayAs, horizontal, ModeEnum.Container)
    End Sub

    Public Sub New(ByVal caption As String, ByVal textDelegate As StringConversionDelegate, ByVal displayAs As DisplayAsEnum, ByVal horizontal As TriState, ByVal mode As ModeEnum)
      Me.New(caption, textDelegate, displayAs, horizontal, mode, False, Nothing)
    End Sub

    Public Sub New(ByVal caption As String, ByVal textDelegate As StringConversionDelegate, ByVal displayAs As DisplayAsEnum, ByVal horizontal As TriState, ByVal mode As ModeEnum, ByVal forceZeroValue As Boolean, ByVal zeroValueText As String)
      MyBase.New(EnumView(Of E).GetCaption(caption, mode, displayAs))
      If Not (GetType(E).IsEnum OrElse GetType(E) Is GetType(Int32)) Then Throw New NotSupportedException("This view is only supported for enum types")
      Me.mCaption = caption
      Me.mTextDelegate = textDelegate
      Me.mDisplayAs = displayAs
      Me.mMode = mode

      ' Whether items run side by side comes from the TriState argument together with a flag that
      ' is True only for radio buttons.
      Me.mHorizontal = Convert.ToBoolean(horizontal, Me.mDisplayAs = DisplayAsEnum.RadioButtons)
      Me.mZeroValueText = zeroValueText

      Me.mValues = New List(Of E)(DirectCast(System.Enum.GetValues(GetType(E)), E()))
      ' A zero entry goes first when forced or when a zero text is given, unless the enum already
      ' has 0. Example: members 1, 2 and 4 with zeroValueText "None" give the list 0, 1, 2, 4, and
      ' the 0 is shown as "None".
      If (forceZeroValue OrElse Me.mZeroValueText IsNot Nothing) AndAlso Not Me.mValues.Contains(ToEnum(0)) Then Me.mValues.Insert(0, ToEnum(0))
    End Sub
  #End Region

  #Region "Methods"
    Public Overloads Property Value() As E
      Get
        ' Before Render no branch returns, so the getter yields the default value of E.
        If Me.mDisplayAs = DisplayAsEnum.Dropdown AndAlso Me.mEnumCombo IsNot Nothing Then
          Return Me.mEnumCombo.Item
        Else
          If Me.mItemControls IsNot Nothing Then
            Dim intValue As Int32 = 0
            For Each rb As Control In Me.mItemControls
              ' For radio buttons the first checked one decides; for check boxes every checked tag
              ' is Or-ed in. Example: boxes tagged 1 and 4 checked give 5, which ToEnum(Int32)
              ' accepts even though 5 is not a member.
              If TypeOf rb Is RadioButton AndAlso DirectCast(rb, RadioButton).Checked Then
                Return Me.ToEnum(rb.Tag)
              ElseIf TypeOf rb Is CheckBox AndAlso DirectCast(rb, CheckBox).Checked Then
                intValue = intValue Or Me.ToInteger(rb.Tag)
              End If
            Next
            ' With no radio button checked, this returns the value for 0.
            Return Me.ToEnum(intValue)
          End If
        End If
      End Get
      Set(ByVal value As E)
        If Me.mDisplayAs = DisplayAsEnum.Dropdown AndAlso Me.mEnumCombo IsNot Nothing Then
          Me.mEnumCombo.Item = value
        Else
          If Me.mDisplayAs = DisplayAsEnum.RadioButtons AndAlso Me.mItemControls IsNot Nothing Then
            ' If no button carries the value, rbValue is Nothing and every button ends up
            ' unchecked.
            Dim rbValue As RadioButton = Me.GetItemControl(Of RadioButton)(value)
            For Each rb As Control In Me.mItemControls
              If TypeOf rb Is RadioButton Then
                DirectCast(rb, RadioButton).Checked = rb Is rbValue
              End If
            Next
          ElseIf Me.mDisplayAs = DisplayAsEnum.CheckBoxes AndAlso Me.mItemControls IsNot Nothing Then
            Dim intValue As Int32 = Me.ToInteger(value)
            For Each cb As Control In Me.mItemControls
              If TypeOf cb Is CheckBox Then
                ' A box is checked when its tag shares any bit with the value: value 5 checks the
                ' boxes tagged 1 and 4 but not 2, and a box tagged 0 is never checked.
                DirectCast(cb, CheckBox).Checked = (Me.ToInteger(cb.Tag) And intValue) <> 0
              End If
            Next
          End If
        End If
      End Set
    End Property

    Public Overrides Property Enabled() As Boolean
      Get
        Return MyBase.Enabled
      End Get
      Set(value As Boolean)
        MyBase.Enabled = value
        ' Container exists only after the base Render, which is why Render reassigns Enabled at
        ' its end.
        If Me.Container IsNot Nothing Then Me.Container.Enabled = value
      End Set
    End Property

    Public Overloads Overridable Property Enabled(ByVal item As E) As Boolean
      Get
        ' Only radio buttons and check boxes are found; for a drop-down or before Render, the
        ' getter returns False and the setter does nothing.
        Dim cntrl As Control = Me.GetItemControl(Of Control)(item)
        If cntrl IsNot Nothing Then Return cntrl.Enabled
      End Get
      Set(ByVal value As Boolean)
        Dim cntrl As Control = Me.GetItemControl(Of Control)(item)
        If cntrl IsNot Nothing Then cntrl.Enabled = value
      End Set
    End Property

    Public Overloads Overrides Function GetMinimumSize() As System.Drawing.Size
      If Me.mDisplayAs = DisplayAsEnum.Dropdown Then
        Return New System.Drawing.Size(Me.StandardWidth \ 2, View.COMBOBOX_HEIGHT + View.DefaultBottomPadding)
      ElseIf Me.mHorizontal Then
        Dim w As Int32 = 0
        For Each value As E In Me.mValues
          ' Side by side, the widths add up and the height stays one row; the Composite label adds
          ' LABEL_HEIGHT.
          w += View.GetTextWidth(Nothing, Me.GetDisplayText(value), View.OPTIONTEXT_PADDING)
        Next
        Dim h As Int32 = View.DefaultBottomPadding + Math.IIf(Me.mMode = ModeEnum.Composite, View.LABEL_HEIGHT, 0)
        If Me.mDisplayAs = DisplayAsEnum.RadioButtons Then
          Return New System.Drawing.Size(w, View.RADIOBUTTON_HEIGHT + h)
        Else 'mCheckBoxes
          Return New System.Drawing.Size(w, View.CHECKBOX_HEIGHT + h)
        End If
      Else
        Dim w As Int32 = 0
        Dim count As Int32 = 0
        For Each value As E In Me.mValues
          ' Stacked, the widest text sets the width and each value adds one row. Example: three
          ' radio buttons in Composite mode need 3 * RADIOBUTTON_HEIGHT + DefaultBottomPadding +
          ' LABEL_HEIGHT.
          w = System.Math.Max(w, View.GetTextWidth(Nothing, Me.GetDisplayText(value), View.OPTIONTEXT_PADDING))
          count += 1
        Next
        Dim h As Int32 = View.DefaultBottomPadding + Math.IIf(Me.mMode = ModeEnum.Composite, View.LABEL_HEIGHT, 0)
        If Me.mDisplayAs = DisplayAsEnum.RadioButtons Then
          Return New System.Drawing.Size(w, count * View.RADIOBUTTON_HEIGHT + h)
        Else 'mCheckBoxes
          Return New System.Drawing.Size(w, count * View.CHECKBOX_HEIGHT + h)
        End If
      End If
    End Function

    Public Overrides Sub Render(ByVal container As IViewContainer)
      MyBase.Render(container)

      If Me.mDisplayAs = DisplayAsEnum.Dropdown Then
        Me.mEnumCombo = Me.CreateEnumeratedComboBox(Of E)(True, AddressOf Me.GetDisplayText)
        AddHandler Me.mEnumCombo.SelectedIndexChanged, AddressOf Me.OnValueSelected
      Else 'mRadioButtons or mCheckBoxes
        Dim l As Int32 = Me.WorkingArea.Left
        Dim t As Int32 = Me.WorkingArea.Top
        ' In Composite mode the caption is drawn as a label, and the items start below it,
        ' indented.
        If Me.mMode = ModeEnum.Composite Then
          Dim lbl As Label = Me.CreateLabel(Me.mCaption, t)
          t = lbl.Bottom
          l = l + View.INDENT_PADDING
        End If

        ' Sized to mValues, so index i matches the value at mValues(i).
        ReDim Me.mItemControls(Me.mValues.Count - 1)
        For i As Int32 = 0 To Me.mValues.Count - 1
          If Me.mDisplayAs = DisplayAsEnum.RadioButtons Then
            Dim rb As RadioButton = Me.CreateRadioButton(Me.GetDisplayText(Me.mValues(i)), t, l)
            AddHandler rb.CheckedChanged, AddressOf Me.OnValueSelected
            Me.mItemControls(i) = rb
          ElseIf Me.mDisplayAs = DisplayAsEnum.CheckBoxes Then
            Dim cb As CheckBox = Me.CreateCheckBox(Me.GetDisplayText(Me.mValues(i)), t, l)
            AddHandler cb.CheckedChanged, AddressOf Me.OnValueSelected
            Me.mItemControls(i) = cb
          End If
          ' The Tag carries the value that Value and GetItemControl read back.
          Me.mItemControls(i).Tag = Me.mValues(i)
          ' The next control starts at the right edge of this one or below it.
          If Me.mHorizontal Then
            l = Me.mItemControls(i).Right
          Else
            t = Me.mItemControls(i).Bottom
          End If
        Next
      End If

      ' Re-applies the current state so that the setter reaches the container, which now exists.
      Me.Enabled = Me.Enabled
    End Sub

    ''' <summary>
    ''' Switching radio buttons raises CheckedChanged for both the button being cleared and the one
    ''' being checked, so this can run twice per click; exceptions are shown instead of escaping the
    ''' event.
    ''' </summary>
    Protected Sub OnValueSelected(ByVal sender As Object, ByVal args As EventArgs)
      Try
        Me.OnValueSelected()
        Me.ViewChange()
      Catch ex As Exception
        Exceptions.Exception.Display(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Hook for subclasses, run before ViewChange on every selection change.
    ''' </summary>
    Protected Overridable Sub OnValueSelected()
    End Sub

    ''' <summary>
    ''' The rendered radio button or check box whose Tag is item, as T; Nothing before Render or
    ''' when there is none.
    ''' </summary>
    Private Function GetItemControl(Of T As Control)(ByVal item As E) As T
      If Me.mItemControls IsNot Nothing Then
        For Each cntrl As Control In Me.mItemControls
          If cntrl IsNot Nothing AndAlso item.Equals(cntrl.Tag) Then Return TryCast(cntrl, T)
        Next
      End If
      Return Nothing
    End Function

    Private Function ToEnum(ByVal value As Object) As E
      Return DirectCast(value, E)
    End Function

    Private Function ToEnum(ByVal value As Int32) As E
      ' Enum.ToObject accepts values that no member defines, such as combined flags.
      Return DirectCast(System.Enum.ToObject(GetType(E), value), E)
    End Function

    Private Function ToInteger(ByVal value As Object) As Int32
      Return CInt(value)
    End Function

    Private Function ToInteger(ByVal value As E) As Int32
      Return System.Convert.ToInt32(value)
    End Function

    Private Function GetDisplayText(ByVal o As Object) As String
      Dim text As String
      If Me.mTextDelegate IsNot Nothing Then
        text = Me.mTextDelegate.Invoke(o)
      ElseIf System.Enum.IsDefined(GetType(E), o) Then
        text = o.ToString
      End If
      ' Nothing compares equal to an empty string, so unset text falls through: a 0 shows
      ' mZeroValueText if one was given, and anything else shows an empty string.
      If text <> String.Empty Then
        Return text
      ElseIf Me.mZeroValueText IsNot Nothing AndAlso Me.ToInteger(o) = 0 Then
        Return Me.mZeroValueText
      Else
        Return String.Empty
      End If
    End Function
  #End Region

  End Class
End Namespace
