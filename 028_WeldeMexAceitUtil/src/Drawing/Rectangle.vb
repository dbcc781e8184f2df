' Derives System.Drawing.Rectangle values by adding offsets to an existing rectangle's position
' and size, and combines sizes by stacking them vertically or side by side. Each Rectangle
' instance stores a fixed top-left corner, an optional bottom-right corner and a movable position
' cursor that starts at the top-left. Increment moves the cursor along one axis, and Reset returns
' one or both axes to the top-left. The bottom-right corner is only stored and returned; no method
' here reads it to limit the cursor.
Option Compare Text

Namespace Drawing

    ''' <summary>
    ''' Represents a rectangular area.
    ''' </summary>
    Public Class Rectangle

#Region "Enumerations"

        ''' <summary>
        ''' Vertical acts on Y and heights, Horizontal on X and widths. Numbering starts at 1, so an
        ''' unset value (0) matches neither branch in Add, Reset or Increment.
        ''' </summary>
        Public Enum OrientationEnum
            Vertical = 1
            Horizontal = 2
        End Enum

#End Region

#Region "Static Methods"

        ''' <summary>
        ''' Gets a <see cref="System.Drawing.Rectangle">rectangle</see> based on the specified 
        ''' rectangle, but with changes in position and size.
        ''' </summary>
        Public Shared Function GetRelativeArea(ByVal referenceArea As System.Drawing.Rectangle, ByVal xOffset As Integer, ByVal yOffset As Integer, _
                                      ByVal widthOffset As Integer, ByVal heightOffset As Integer) As System.Drawing.Rectangle

            ' All four deltas are added, so negative values move up or left and shrink the area.
            ' Example: (10,20,100,50) with 5,-5,10,0 gives (15,15,110,50). Nothing stops width or
            ' height from going negative.
            Return New System.Drawing.Rectangle(referenceArea.X + xOffset, referenceArea.Y + yOffset, referenceArea.Width + widthOffset, _
                                              referenceArea.Height + heightOffset)

        End Function

        ''' <summary>
        ''' Gets a <see cref="System.Drawing.Rectangle">rectangle</see> based on the specified 
        ''' rectangle, but with changes in position and size.
        ''' </summary>
        Public Shared Function GetRelativeArea(ByVal referenceArea As System.Drawing.Rectangle, ByVal locationOffset As System.Drawing.Point, ByVal sizeDelta As System.Drawing.Size) As System.Drawing.Rectangle

            ' Same arithmetic as the four-integer overload, with the deltas packed into a Point
            ' and a Size.
            Return New System.Drawing.Rectangle(referenceArea.X + locationOffset.X, referenceArea.Y + locationOffset.Y, referenceArea.Width + sizeDelta.Width, _
                                              referenceArea.Height + sizeDelta.Height)

        End Function

        ''' <summary>
        ''' Gets a <see cref="System.Drawing.Rectangle">rectangle</see> based on the specified 
        ''' rectangle, but with changes in position and size.
        ''' </summary>
        Public Shared Function GetRelativeArea(ByVal referenceArea As System.Drawing.Rectangle, ByVal sizeDelta As System.Drawing.Size) As System.Drawing.Rectangle

            ' X and Y are kept; only width and height change.
            Return New System.Drawing.Rectangle(referenceArea.X, referenceArea.Y, referenceArea.Width + sizeDelta.Width, _
                                              referenceArea.Height + sizeDelta.Height)

        End Function

        ''' <summary>
        ''' Gets a <see cref="System.Drawing.Rectangle">rectangle</see> based on the specified 
        ''' rectangle, but with changes in position.
        ''' </summary>
        Public Shared Function GetRelativeArea(ByVal referenceArea As System.Drawing.Rectangle, ByVal locationOffset As System.Drawing.Point) As System.Drawing.Rectangle

            ' Width and height are kept; only the location moves.
            Return New System.Drawing.Rectangle(referenceArea.X + locationOffset.X, referenceArea.Y + locationOffset.Y, referenceArea.Width, _
                                              referenceArea.Height)

        End Function

        ''' <summary>
        ''' Adds the specified sizes according to the specified orientation.
        ''' </summary>
        Public Shared Function Add(ByVal orientation As OrientationEnum, ByVal ParamArray sizes As System.Drawing.Size()) As System.Drawing.Size

            ' Starting from (0,0) means an empty sizes array returns (0,0).
            Dim boundary As System.Drawing.Size = New System.Drawing.Size(0, 0)

            For Each size In sizes
                ' Stacking top to bottom: the width is the widest item and the heights add up.
                ' Example: (30,10) and (50,20) give (50,30).
                If (orientation = OrientationEnum.Vertical) Then
                    boundary = New System.Drawing.Size(Math.Max(boundary.Width, size.Width), boundary.Height + size.Height)
                ElseIf (orientation = OrientationEnum.Horizontal) Then
                    ' Side by side: the widths add up and the height is the tallest item. The same
                    ' inputs give (80,20).
                    boundary = New System.Drawing.Size(boundary.Width + size.Width, Math.Max(boundary.Height, size.Height))
                Else
                    ' An orientation that is neither value, such as 0, sums both dimensions, so
                    ' the same inputs give (80,30).
                    boundary = New System.Drawing.Size(boundary.Width + size.Width, boundary.Height + size.Height)
                End If
            Next size

            Return boundary

        End Function

#End Region

#Region "Public Interface"

#Region "Construction"

        ''' <summary>
        ''' The cursor starts at topLeft. With this overload, bottomRight stays as the default Point
        ''' (0,0).
        ''' </summary>
        Public Sub New(ByVal topLeft As System.Drawing.Point)

            mTopLeft = topLeft

            mPosition.Y = mTopLeft.Y
            mPosition.X = mTopLeft.X

        End Sub

        Public Sub New(ByVal topLeft As System.Drawing.Point, ByVal bottomRight As System.Drawing.Point)
            ' Chaining to the one-argument constructor sets the top-left and the cursor before the
            ' bottom-right is stored.
            Me.New(topLeft)
            mBottomRight = bottomRight
        End Sub
#End Region

#Region "Properties"

        Public ReadOnly Property TopLeft As System.Drawing.Point
            Get
                Return mTopLeft
            End Get
        End Property

        Public ReadOnly Property BottomRight As System.Drawing.Point
            Get
                Return mBottomRight
            End Get
        End Property

        ''' <summary>
        ''' The setter is not clamped to the corners, so the cursor can be placed anywhere.
        ''' </summary>
        Public Property Position As System.Drawing.Point
            Get
                Return mPosition
            End Get
            Set(ByVal value As System.Drawing.Point)
                mPosition = value
            End Set
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Resets the position.
        ''' </summary>
        Public Sub Reset()
            ' Both axes go back to the top-left, the same state the constructor leaves.
            mPosition.Y = mTopLeft.Y
            mPosition.X = mTopLeft.X
        End Sub

        ''' <summary>
        ''' Only the chosen axis is reset. Example: cursor (40,70) with top-left (10,20) and
        ''' Reset(Horizontal) gives (10,70).
        ''' </summary>
        Public Sub Reset(ByVal orientation As OrientationEnum)
            If (orientation = OrientationEnum.Vertical) Then
                mPosition.Y = mTopLeft.Y
            ElseIf (orientation = OrientationEnum.Horizontal) Then
                mPosition.X = mTopLeft.X
            End If
        End Sub

        Public Sub Increment(ByVal orientation As OrientationEnum)
            ' Steps one unit along the chosen axis.
            Increment(orientation, 1)
        End Sub

        ''' <summary>
        ''' amount may be negative to step back. An unrecognised orientation leaves the cursor
        ''' unchanged.
        ''' </summary>
        Public Sub Increment(ByVal orientation As OrientationEnum, ByVal amount As Integer)
            If (orientation = OrientationEnum.Vertical) Then
                ' mPosition is a field holding a Point structure, so the member assignment changes
                ' the stored cursor in place.
                mPosition.Y += amount
            ElseIf (orientation = OrientationEnum.Horizontal) Then
                mPosition.X += amount
            End If
        End Sub

#End Region

#End Region

#Region "Non-Public Members"

#Region "Fields"
        Private mTopLeft As System.Drawing.Point
        Private mBottomRight As System.Drawing.Point
        ''' <summary>
        ''' This initializer runs before either constructor, which then overwrites it with the
        ''' top-left.
        ''' </summary>
        Private mPosition As System.Drawing.Point = New System.Drawing.Point()
#End Region

#End Region


    End Class


End Namespace
