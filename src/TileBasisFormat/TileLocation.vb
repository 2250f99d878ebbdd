Namespace Island.TileBasisFormat
    ''' <summary>
    ''' Grid coordinate stored as a value type. Methods that return a TileLocation give a changed
    ''' copy. SetByValues and MoveIntoBounds change this instance.
    ''' </summary>
    Public Structure TileLocation
        Friend TX, TY As Integer
        Public Sub New(ByVal X As Integer, ByVal Y As Integer)
            TX = X
            TY = Y
        End Sub
        'Returns the input Direction as the "Left Face" of a Being facing Direction D
        Public Shared Function LeftFace(ByVal D As Direction) As Direction
            ' Facing Left, the left side points Down because Y grows downward. Any value other
            ' than the four directions falls through and returns the default Direction value.
            If D = Direction.Left_Direction Then Return Direction.Down_Direction
            If D = Direction.Up_Direction Then Return Direction.Left_Direction
            If D = Direction.Right_Direction Then Return Direction.Up_Direction
            If D = Direction.Down_Direction Then Return direction.Right_Direction
        End Function
        'Returns the input Direction as the "Right Face" of a Being facing Direction D
        Public Shared Function RightFace(ByVal D As Direction) As Direction
            If D = Direction.Left_Direction Then Return Direction.Up_Direction
            If D = Direction.Up_Direction Then Return Direction.Right_Direction
            If D = Direction.Right_Direction Then Return Direction.Down_Direction
            If D = Direction.Down_Direction Then Return Direction.Left_Direction
        End Function
        'Returns the input Direction as the "About Face" of a being facing Direction D
        Public Shared Function AboutFace(ByVal D As Direction) As Direction
            If D = Direction.Left_Direction Then Return Direction.Right_Direction
            If D = Direction.Up_Direction Then Return Direction.Down_Direction
            If D = Direction.Right_Direction Then Return Direction.Left_Direction
            If D = Direction.Down_Direction Then Return Direction.Up_Direction
        End Function
        Public Sub SetByValues(ByVal X As Integer, ByVal Y As Integer)
            TX = X
            TY = Y
        End Sub
        Public Function Translation(ByVal delX As Integer, ByVal delY As Integer) As TileLocation
            ' The result starts as a default TileLocation, so both fields are set from this one,
            ' and Me is unchanged.
            Translation.TX = TX + delX
            Translation.TY = TY + delY
        End Function
        'Returns the Tile One Move Away in Direction D
        Public Function MoveByDirection(ByVal D As Direction) As TileLocation
            ' Starts from a copy of Me, so only one axis changes and this location stays put. Up
            ' lowers TY because rows count downward.
            MoveByDirection = Me
            If D = Direction.Left_Direction Then MoveByDirection.TX = TX - 1
            If D = Direction.Up_Direction Then MoveByDirection.TY = TY - 1
            If D = Direction.Right_Direction Then MoveByDirection.TX = TX + 1
            If D = Direction.Down_Direction Then MoveByDirection.TY = TY + 1
        End Function
        'Returns the Tile Distance Moves Away in Direction D
        Public Function MoveByDirection(ByVal D As Direction, ByVal Distance As Integer) As TileLocation
            ' A negative Distance moves the opposite way.
            MoveByDirection = Me
            If D = Direction.Left_Direction Then MoveByDirection.TX = TX - Distance
            If D = Direction.Up_Direction Then MoveByDirection.TY = TY - Distance
            If D = Direction.Right_Direction Then MoveByDirection.TX = TX + Distance
            If D = Direction.Down_Direction Then MoveByDirection.TY = TY + Distance
        End Function
        'Determines if the Location is within Boundary
        Public Function InBounds(ByRef Boundary As Rectangle) As Boolean
            ' Right and Bottom are exclusive: Rectangle(0, 0, 10, 8) accepts TX 0..9 and TY 0..7.
            Return (TX >= Boundary.Left AndAlso TX < Boundary.Right AndAlso TY >= Boundary.Top AndAlso TY < Boundary.Bottom)
        End Function
        'Moves the TileLocation inside the Boundary Rectangle
        Public Function MoveIntoBounds(ByRef Boundary As Rectangle) As Integer
            ' Clamps this instance and returns the total tiles moved across both axes. With Right
            ' = 10 and TX = 12, TX becomes 9 and 3 is returned. If TY was also -2 with Top = 0, a
            ' further 2 is added. Calling it on a copy, such as a property value, changes only the
            ' copy.
            MoveIntoBounds = 0
            If TX < Boundary.Left Then
                MoveIntoBounds = Boundary.Left - TX
                TX = Boundary.Left
            ElseIf TX >= Boundary.Right Then
                MoveIntoBounds = TX - Boundary.Right + 1
                TX = Boundary.Right - 1
            End If
            If TY < Boundary.Top Then
                MoveIntoBounds += Boundary.Top - TY
                TY = Boundary.Top
            ElseIf TY >= Boundary.Bottom Then
                MoveIntoBounds += TY - Boundary.Bottom + 1
                TY = Boundary.Bottom - 1
            End If
        End Function
        'Determines the distance to MoveTo in Direction D
        Public Function DirectionalDistance(ByVal D As Direction, ByVal MoveTo As TileLocation) As Integer
            ' Signed: the result is negative when MoveTo lies behind D. Any other Direction gives
            ' Integer.MaxValue.
            If D = Direction.Down_Direction Then Return MoveTo.TY - TY
            If D = Direction.Left_Direction Then Return TX - MoveTo.TX
            If D = Direction.Right_Direction Then Return MoveTo.TX - TX
            If D = Direction.Up_Direction Then Return TY - MoveTo.TY
            Return Integer.MaxValue
        End Function
        'Gives the Keys.KeyCode value which corresponds to an Arrow Key moving in Direction D
        Public Shared Function KeyCodeFromDirection(ByVal D As Direction) As Keys
            If D = Direction.Down_Direction Then Return Keys.Down
            If D = Direction.Left_Direction Then Return Keys.Left
            If D = Direction.Right_Direction Then Return Keys.Right
            If D = Direction.Up_Direction Then Return Keys.Up
            ' Non-arrow directions map to Keys.Enter.
            Return Keys.Enter
        End Function
        'Gives the Direction that the input arrow key corresponds to
        Public Shared Function DirectionFromKeyCode(ByVal K As Keys) As Direction
            ' Compares the whole Keys value, so modifier bits such as Shift plus Up give
            ' No_Direction. Pass a KeyCode.
            If K = Keys.Down Then Return Direction.Down_Direction
            If K = Keys.Left Then Return Direction.Left_Direction
            If K = Keys.Right Then Return Direction.Right_Direction
            If K = Keys.Up Then Return Direction.Up_Direction
            Return Direction.No_Direction
        End Function
        ' Compares the Input TileLocation To the Current
        Public Function Equals(ByVal TL As TileLocation) As Boolean
            ' This overload takes a TileLocation. Calls made through Object use the inherited
            ' field comparison instead.
            Return (TL.TX = TX AndAlso TL.TY = TY)
        End Function
    End Structure

End Namespace
