' A movable tile that stays within a rectangle fixed at construction and remembers the last
' direction it moved in. Each Move overload builds a destination from the current location using
' TileLocation helpers. It adjusts that destination for the bounds and, in the map-aware
' overloads, for tiles whose data is listed as blocked. It then stores the destination and sets
' the heading. The return value is how far the cursor actually went in that direction.
Namespace Island.TileBasisFormat
    Public Class MapCursor
        Inherits BackgroundTile
        Private S1, S2 As Short
        Private Head As Direction
        Protected MyBounds As Rectangle
        ''' <summary>
        ''' Rectangle is a structure, so MyBounds holds a copy and later changes to the caller's
        ''' rectangle do not move the bounds. The heading starts as Left.
        ''' </summary>
        Public Sub New(ByVal StartX As Integer, ByVal StartY As Integer, ByRef Boundary As Rectangle)
            MyBase.New(StartX, StartY)
            MyBounds = Boundary
            Head = Direction.Left_Direction
        End Sub
        Public Sub New(ByVal StartX As Integer, ByVal StartY As Integer, ByVal Data As Short, ByRef Boundary As Rectangle)
            MyBase.New(StartX, StartY)
            MyBounds = Boundary
            Me.Data = Data
            Head = Direction.Left_Direction
        End Sub
        Public Sub New(ByVal StartX As Integer, ByVal StartY As Integer, ByVal Data As Short, ByRef Boundary As Rectangle, ByVal S1 As Short, ByVal S2 As Short)
            MyBase.New(StartX, StartY)
            MyBounds = Boundary
            Me.Data = Data
            Head = Direction.Left_Direction
            Me.S1 = S1
            Me.S2 = S2
        End Sub
        ''' <summary>
        ''' Steps one tile and clamps it into bounds, returning the real distance moved. At X = Left
        ''' moving left, the step to Left - 1 is clamped back and 0 is returned.
        ''' </summary>
        Public Function Move(ByVal D As Direction) As Integer
            Dim Dest As TileLocation = Tilelocation
            Dest = Dest.MoveByDirection(D)
            Dest.MoveIntoBounds(MyBounds)
            Move = mTL.DirectionalDistance(D, Dest)
            mTL = Dest
            Head = D
        End Function
        ''' <summary>
        ''' Jumps Distance tiles at once and clamps any overshoot. Moving 5 right from Right - 3
        ''' lands on Right - 1 and returns 2.
        ''' </summary>
        Public Function Move(ByVal D As Direction, ByVal Distance As Integer) As Integer
            Dim Dest As TileLocation = Tilelocation
            Dest = Dest.MoveByDirection(D, Distance)
            Dest.MoveIntoBounds(MyBounds)
            Move = mTL.DirectionalDistance(D, Dest)
            mTL = Dest
            Head = D
        End Function
        Public Function Move(ByVal D As Direction, ByRef Map As MapGrid, ByVal BlockedData() As Short) As Integer
            Dim Dest As TileLocation = Tilelocation
            Dest = Dest.MoveByDirection(D)
            If Not Dest.InBounds(MyBounds) Then
                Dest.MoveIntoBounds(MyBounds)
            Else
                Dim DestData As Short = Map.At(Dest.TX, Dest.TY)
                ' BinarySearch needs BlockedData sorted ascending. A blocked destination is undone
                ' by stepping back, so the result is 0.
                If Array.BinarySearch(BlockedData, DestData) >= 0 Then Dest = Dest.MoveByDirection(TileLocation.AboutFace(D))
            End If
            Move = mTL.DirectionalDistance(D, Dest)
            mTL = Dest
            Head = D
        End Function
        Public Function Move(ByVal D As Direction, ByVal Distance As Integer, ByRef Map As MapGrid, ByVal BlockedData() As Short, ByVal FullPathCheck As Boolean) As Integer
            Dim Dest As TileLocation = Tilelocation
            Move = Distance
            For i As Integer = 1 To Distance
                Dest = Dest.MoveByDirection(D)
                ' OrElse skips Map.At when the step leaves the bounds. The first bad step is
                ' undone, and setting i to Distance ends the loop. With Distance 3 and a block at
                ' step 2, the cursor stops on the first tile and returns 1. A Distance of 0 or
                ' less leaves the cursor in place and returns Distance.
                If Not Dest.InBounds(MyBounds) OrElse Array.BinarySearch(BlockedData, Map.At(Dest.TX, Dest.TY)) >= 0 Then
                    Dest = Dest.MoveByDirection(TileLocation.AboutFace(D))
                    Move = i - 1
                    i = Distance
                End If
            Next i
            mTL = Dest
            ' Heading is updated even when no tile was crossed.
            Head = D
        End Function
        Public Sub MoveTo(ByVal TL As TileLocation)
            ' Sets the location directly, with no bounds check, and leaves Heading unchanged.
            mTL = TL
        End Sub
        Public Function IsInTileCollection(ByVal TLS() As BackgroundTile) As Boolean
            ' Scans every element without stopping early; an empty array leaves the result at its
            ' default of False.
            For i As Integer = 0 To TLS.GetUpperBound(0)
                Dim Location As TileLocation = TLS(i).Tilelocation
                If Location.Equals(Tilelocation) Then IsInTileCollection = True
            Next i
        End Function
        'Prevents removing MapCursor. Use the Game's CursorBounds Property to change this.
        Public ReadOnly Property Boundary() As Rectangle
            Get
                Return MyBounds
            End Get
        End Property
        'Setting1-2 are used for special purposes defined in the game files
        Public Property Setting1() As Short
            Get
                Return S1
            End Get
            Set(ByVal value As Short)
                S1 = value
            End Set
        End Property
        Public Property Setting2() As Short
            Get
                Return S2
            End Get
            Set(ByVal value As Short)
                S2 = value
            End Set
        End Property
        'Heading gives the last direction the cursor moved
        Public Property Heading() As Direction
            Get
                Return Head
            End Get
            Set(ByVal value As Direction)
                Head = value
            End Set
        End Property
    End Class
End Namespace
