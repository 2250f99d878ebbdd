' Keeps an ordered, index-addressed list of map cursors and reports when a cursor written through
' the indexer shares a tile location with another cursor. Every lookup compares cursor tile
' locations using Equals. Collision checks run only in the two-argument indexer setter when its
' flag is True, and in UpdateByIndexReassign, which calls that setter. Add, AddRange and the
' removal methods never raise Collision. The two event-argument classes carry a direction, or the
' pair of indexes involved in a collision.
Option Explicit On

Namespace Island.TileBasisFormat

    Public Class DirectionEventArgs
        Inherits EventArgs

        '140901
        'Handling Holding Arrow Key press handling
        Public D As Direction

        Public Sub New(ByVal Direction As Direction)
            Me.D = Direction
        End Sub

    End Class

    Public Class CursorCollisionEventArgs
        Inherits EventArgs

        '140426
        'Enable Senses and Actions
        Public ColliderIndex As Integer
        Public CollideeIndex As Integer

        ''' <summary>
        ''' ColliderIndex receives the index that was just written, and CollideeIndex receives the
        ''' other cursor found on the same tile.
        ''' </summary>
        Public Sub New(ByVal ColliderIndex As Integer, ByVal CollideeIndex As Integer)
            Me.CollideeIndex = CollideeIndex
            Me.ColliderIndex = ColliderIndex
        End Sub

    End Class


    Public Class MapCursorSet

        Public Event Collision As CursorCollisionEventHandler

        Private Cursors As ArrayList

        Public Sub New(ByVal Capacity As Integer)
            Cursors = New ArrayList(Capacity)
        End Sub

        Public Sub New()
            Cursors = New ArrayList()
        End Sub

        Sub Add(ByVal Item As MapCursor)
            Cursors.Add(Item)
        End Sub

        ''' <summary>
        ''' The getter ignores CollisionCheck. The setter stores the value first and then scans
        ''' every other index, raising one Collision per match. For example, writing index 2 onto a
        ''' tile also held by cursors 0 and 4 raises (2,0) and then (2,4).
        ''' </summary>
        Default Property Item(ByVal Index As Integer, ByVal CollisionCheck As Boolean) As MapCursor
            Get
                Return CType(Cursors.Item(Index), MapCursor)
            End Get
            Set(ByVal Value As MapCursor)
                Cursors.Item(Index) = Value
                If CollisionCheck = True Then
                    For i As Integer = 0 To Cursors.Count - 1
                        ' Skipping the written slot keeps a cursor from colliding with itself.
                        If Index <> i Then
                            Dim CheckingCursor As MapCursor = CType(Cursors.Item(i), MapCursor)
                            Dim CursorLocation As TileLocation = CheckingCursor.Tilelocation
                            If CursorLocation.Equals(Value.Tilelocation) Then
                                '140426
                                'Enable Senses and Actions
                                RaiseEvent Collision(Me, New CursorCollisionEventArgs(Index, i))
                            End If
                        End If
                    Next
                End If
            End Set
        End Property

        Function IndexOf(ByVal Curse As MapCursor) As Integer
            Return Cursors.IndexOf(Curse)
        End Function

        ReadOnly Property Count() As Integer
            Get
                Return Cursors.Count
            End Get
        End Property

        Function Contains(ByVal Curse As MapCursor) As Boolean
            Return Cursors.Contains(Curse)
        End Function

        Function CursorAtLocation(ByVal TL As TileLocation) As Integer
            ' -1 when no cursor stands there, as IndexOf gives.
            CursorAtLocation = -1
            For n As Integer = 0 To Cursors.Count - 1
                Dim y As MapCursor = CType(Cursors.Item(n), MapCursor)
                Dim z As TileLocation = y.Tilelocation
                If z.Equals(TL) = True Then
                    CursorAtLocation = n
                    ' Pushing the loop variable past its bound ends the loop at the first match,
                    ' so the lowest matching index is returned.
                    n = Cursors.Count
                End If
            Next
        End Function

        Sub Remove(ByVal MC As MapCursor)
            Cursors.Remove(MC)
        End Sub

        Sub RemoveAt(ByVal Index As Integer)
            Cursors.RemoveAt(Index)
        End Sub

        Public Function CursorsAtPosition(ByVal BT As BackgroundTile) As MapCursor()
            Dim ArrL As New ArrayList(4)
            For Each MC As MapCursor In Cursors
                Dim CursorLocation As TileLocation = MC.Tilelocation
                ' When no cursor matches, the result is an empty array rather than Nothing.
                If CursorLocation.Equals(BT.Tilelocation) = True Then
                    ArrL.Add(MC)
                End If
            Next
            Return CType(ArrL.ToArray(GetType(MapCursor)), MapCursor())
        End Function

        ''' <summary>
        ''' Each cursor is added once for every matching tile in BTS, so a tile listed twice yields
        ''' the same cursor twice.
        ''' </summary>
        Function CursorsFromTilelist(ByVal BTS() As BackgroundTile) As MapCursor()
            Dim ArrL As New ArrayList(15)
            For Each MC As MapCursor In Cursors
                For i As Integer = 0 To BTS.GetUpperBound(0)
                    Dim CursorLocation As TileLocation = MC.Tilelocation
                    If CursorLocation.Equals(BTS(i).Tilelocation) Then
                        ArrL.Add(MC)
                    End If
                Next
            Next
            Return CType(ArrL.ToArray(GetType(MapCursor)), MapCursor())
        End Function

        Sub AddRange(ByVal Items() As MapCursor)
            Cursors.AddRange(Items)
        End Sub

        Sub UpdateByIndexReassign(ByVal MC As MapCursor)
            ' MC must already be in the set. Otherwise r is -1 and the indexer assignment throws
            ' ArgumentOutOfRangeException before any collision check runs.
            Dim r As Integer = Cursors.IndexOf(MC)
            Item(r, True) = MC
        End Sub

        Sub Clear()
            Cursors.Clear()
        End Sub

        Sub Sort()
            ' ArrayList.Sort uses the default comparer, so the cursors must implement IComparable.
            ' Indexes held from earlier calls or Collision events may no longer point to the same
            ' cursors after sorting.
            Cursors.Sort()
        End Sub

    End Class

End Namespace
