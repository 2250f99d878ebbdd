' Holds a fixed set of fighters together with per-slot screen positions, animation counters and
' level-up flags. It re-raises each fighter's events as array events tagged with that fighter's
' slot. Fighters are attached through PickFighter, which wires the private At_ handlers to them.
' Each handler finds the sender with Array.IndexOf and adds one, so the index an event reports
' matches the 1-based index PickFighter takes. At_Level also marks the slot in Justleveled, and
' the flag stays set until ClearJustLeveled resets it.
Namespace Island
Public Class HPDiffEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Amount of HP change reported by the fighter; FighterArray copies it unchanged into
    ''' HPDiffIndexedEventArgs.
    ''' </summary>
    Public Change As Integer
    Public Sub New(ByVal DelHP As Integer)
        Change = DelHP
    End Sub
End Class
Public Class HPDiffIndexedEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' 1-based slot of the fighter in its FighterArray, as computed by the At_ handlers.
    ''' </summary>
    Public Index As Integer
    Public Change As Integer
    Public Sub New(ByVal Idx As Integer, ByVal DelHP As Integer)
        Change = DelHP
        Index = Idx
    End Sub
End Class
Public Class FighterArray
    Public Event HPLow As HPLowArrayEventHandler
    Public Event HPHigh As HPHighArrayEventHandler
    Public Event CriticalHit As CriticalHitArrayEventHandler
    Public Event LevelUp As IndexedEventHandler
    Public Event DodgedAttack As IndexedEventHandler
    Public Event HPChanged As HPChangedArrayEventHandler
    Public Event KOd As KOdArrayEventHandler
    ''' <summary>
    ''' ReDim gives every array NumToInstantiate + 1 elements (bounds 0 to N). Fighters is read and
    ''' written at Index - 1, while Justleveled is set at the 1-based slot, so the two are offset by
    ''' one.
    ''' </summary>
    Private Fighters() As Fighter
    Private Xlocs() As Integer
    Private Ylocs() As Integer
    Private Animvals() As Integer
    Private Justleveled() As Boolean
    Private cnt As Integer
    Public Suppress As Boolean
    Public ReadOnly Property Count() As Integer
        Get
            Return cnt
        End Get
    End Property
    ''' <summary>
    ''' Default property, so arr(i) reads or writes the X location stored at element i.
    ''' </summary>
    Default Public Property Xof(ByVal Index As Integer) As Integer
        Get
            Return Xlocs(Index)
        End Get
        Set(ByVal Value As Integer)
            Xlocs(Index) = Value
        End Set
    End Property
    Public Property Yof(ByVal Index As Integer) As Integer
        Get
            Return Ylocs(Index)
        End Get
        Set(ByVal Value As Integer)
            Ylocs(Index) = Value
        End Set
    End Property
    Public ReadOnly Property Anims(ByVal Index As Integer) As Integer
        Get
            Return Animvals(Index)
        End Get
    End Property
    Public Property HasJustLeveled(ByVal Index As Integer) As Boolean
        Get
            Return Justleveled(Index)
        End Get
        Set(ByVal Value As Boolean)
            Justleveled(Index) = Value
        End Set
    End Property
    ''' <summary>
    ''' Advances the counter and wraps once past 16: 15 + 3 = 18 becomes 2, while exactly 16 is
    ''' kept.
    ''' </summary>
    Public Sub IncreaseAnim(ByVal Index As Integer, ByVal Value As Integer)
        Animvals(Index) += Value
        If Animvals(Index) > 16 Then Animvals(Index) -= 16
    End Sub
    Public Sub SetPoint(ByVal Index As Integer, ByVal X As Integer, ByVal Y As Integer)
        Xlocs(Index) = X
        Ylocs(Index) = Y
    End Sub
    Public Sub New(ByVal NumToInstantiate As Integer)
        ReDim Fighters(NumToInstantiate)
        ReDim Xlocs(NumToInstantiate)
        ReDim Ylocs(NumToInstantiate)
        ReDim Animvals(NumToInstantiate)
        ReDim Justleveled(NumToInstantiate)
        ' With upper bound N each array holds N + 1 elements; Count reports N.
        cnt = NumToInstantiate
    End Sub
    Private Sub At_HPChange(ByVal sender As Object, ByVal e As HPDiffEventArgs)
        ' IndexOf gives the 0-based position of the sender in Fighters, and adding one converts it
        ' to the slot number PickFighter uses; the fighter stored at Fighters(0) reports index 1.
        RaiseEvent HPChanged(Me, New HPDiffIndexedEventArgs(Array.IndexOf(Fighters, sender) + 1, e.Change))
    End Sub
    Private Sub At_HPHigh(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent HPHigh(Me, New IndexedEventArgs(Array.IndexOf(Fighters, sender) + 1))
    End Sub
    Private Sub At_HPLow(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent HPLow(Me, New IndexedEventArgs(Array.IndexOf(Fighters, sender) + 1))
    End Sub
    Private Sub At_KO(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent KOd(Me, New IndexedEventArgs(Array.IndexOf(Fighters, sender) + 1))
    End Sub
    Private Sub At_Critical(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent CriticalHit(Me, New IndexedEventArgs(Array.IndexOf(Fighters, sender) + 1))
    End Sub
    Private Sub At_Dodge(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent DodgedAttack(Me, New IndexedEventArgs(Array.IndexOf(Fighters, sender) + 1))
    End Sub
    Private Sub At_Level(ByVal sender As Object, ByVal e As EventArgs)
        ' The flag is set before LevelUp is raised, so handlers already see HasJustLeveled as True
        ' for this slot.
        Justleveled(Array.IndexOf(Fighters, sender) + 1) = True
        RaiseEvent LevelUp(Me, New IndexedEventArgs(Array.IndexOf(Fighters, sender) + 1))
    End Sub
    Public Sub NewTurnAll()
        Dim Loc As Integer
        ' Visits elements 0 to cnt - 1, which PickFighter fills for slots 1 to cnt, and skips
        ' empty ones.
        For Loc = 0 To cnt - 1
            If Fighters(Loc) IsNot Nothing Then Fighters(Loc).NewTurnUpdate()
        Next Loc
    End Sub
    Public Sub ClearJustLeveled()
        Dim Loc As Integer
        ' Runs to cnt inclusive, clearing every element, including the one that the 1-based slot
        ' cnt uses.
        For Loc = 0 To cnt
            Justleveled(Loc) = False
        Next Loc
    End Sub
    Public Property PickFighter(ByVal Index As Integer) As Fighter
        Get
            ' Index is 1-based: PickFighter(1) returns Fighters(0).
            Return Fighters(Index - 1)
        End Get
        Set(ByVal Value As Fighter)
            If Value IsNot Nothing Then
                ' Removing before adding stops a fighter reassigned to the same slot from being
                ' subscribed twice, which would raise each array event twice. RemoveHandler does
                ' nothing if the handler was not attached.
                RemoveHandler Value.HPChanged, AddressOf At_HPChange
                RemoveHandler Value.HPHigh, AddressOf At_HPHigh
                RemoveHandler Value.HPLow, AddressOf At_HPLow
                RemoveHandler Value.KOd, AddressOf At_KO
                RemoveHandler Value.CriticalHit, AddressOf At_Critical
                RemoveHandler Value.DodgedAttack, AddressOf At_Dodge
                RemoveHandler Value.LevelUp, AddressOf At_Level
                AddHandler Value.HPChanged, AddressOf At_HPChange
                AddHandler Value.HPHigh, AddressOf At_HPHigh
                AddHandler Value.HPLow, AddressOf At_HPLow
                AddHandler Value.KOd, AddressOf At_KO
                AddHandler Value.CriticalHit, AddressOf At_Critical
                AddHandler Value.DodgedAttack, AddressOf At_Dodge
                AddHandler Value.LevelUp, AddressOf At_Level
            End If
            ' Assigning Nothing or another fighter detaches the current occupant, so it no longer
            ' reports through this array.
            If Fighters(Index - 1) IsNot Nothing AndAlso Fighters(Index - 1) IsNot Value Then
                RemoveHandler Fighters(Index - 1).HPChanged, AddressOf At_HPChange
                RemoveHandler Fighters(Index - 1).HPHigh, AddressOf At_HPHigh
                RemoveHandler Fighters(Index - 1).HPLow, AddressOf At_HPLow
                RemoveHandler Fighters(Index - 1).KOd, AddressOf At_KO
                RemoveHandler Fighters(Index - 1).CriticalHit, AddressOf At_Critical
                RemoveHandler Fighters(Index - 1).DodgedAttack, AddressOf At_Dodge
                RemoveHandler Fighters(Index - 1).LevelUp, AddressOf At_Level
            End If
            Fighters(Index - 1) = Value
        End Set
    End Property
End Class
End Namespace
