' Holds a table cell's content section, border and alignment settings, and a shading value kept
' between 0 and 100, with Clone producing a copy.
Imports WeldeMex.Aceit.Util.Xml


Namespace Rtf

	Public Class RtfCell

		Public FitToCell As Boolean
		Public Alignment As VerticalAlignmentEnum
		Public Section As RtfSection
		Public TopBorder As BorderTypeEnum
		Public LeftBorder As BorderTypeEnum
		Public RightBorder As BorderTypeEnum
		Public BottomBorder As BorderTypeEnum
		Private mShading As Single


		Public Property Shading() As Single
			Get
				Return mShading
			End Get
			Set(ByVal Value As Single)
				' Out-of-range values are clamped rather than rejected, so 150 stores 100 and -5
				' stores 0.
				If Value > 100 Then
					mShading = 100
				ElseIf Value < 0 Then
					mShading = 0
				Else
					mShading = Value
				End If
			End Set
		End Property

		Public Function Clone() As RtfCell
			Dim cell As New RtfCell
			' Section must not be Nothing, or this call throws; the copy gets the section's own
			' Clone result instead of a shared reference.
			cell.Section = Me.Section.Clone
			cell.FitToCell = Me.FitToCell
			cell.Alignment = Me.Alignment
			cell.TopBorder = Me.TopBorder
			cell.LeftBorder = Me.LeftBorder
			cell.RightBorder = Me.RightBorder
			cell.BottomBorder = Me.BottomBorder
			cell.Shading = Me.mShading

			Return cell
		End Function

	End Class

End Namespace
