Imports System.Reflection

''' <summary>
''' Drives the form as the program does: it is shown (Load runs), and keys and clock ticks reach
''' its own handlers. Private state is read back by name.
''' </summary>
Public Class Game
    Implements IDisposable
    Public ReadOnly Form As Isla
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Public Sub New()
        Form = New Isla
        Form.Show()
    End Sub

    Default Public Property Value(ByVal Name As String) As Object
        Get
            Return Field(Name).GetValue(Form)
        End Get
        Set(ByVal V As Object)
            Field(Name).SetValue(Form, V)
        End Set
    End Property

    ' WithEvents fields are kept under an underscore.
    Private Function Field(ByVal Name As String) As FieldInfo
        Return If(GetType(Isla).GetField(Name, Flags), GetType(Isla).GetField("_" & Name, Flags))
    End Function

    Public Function Invoke(ByVal Name As String, ByVal ParamArray Args() As Object) As Object
        Return GetType(Isla).GetMethod(Name, Flags).Invoke(Form, Args)
    End Function

    Public Sub Tick(Optional ByVal Count As Integer = 1)
        For I As Integer = 1 To Count
            Invoke("Clock_Tick", Form, EventArgs.Empty)
        Next
    End Sub

    ' A key pressed and let go, as the window hands it on, then the clock runs on.
    Public Sub Press(ByVal K As Keys, Optional ByVal Ticks As Integer = 1)
        Invoke("Isla_KeyDown", Form, New KeyEventArgs(K))
        If Form.IsDisposed Then Return
        If K >= Keys.A AndAlso K <= Keys.Z OrElse K >= Keys.D0 AndAlso K <= Keys.D9 OrElse K = Keys.Enter OrElse K = Keys.Escape OrElse K = Keys.Back Then
            Invoke("Isla_KeyPress", Form, New KeyPressEventArgs(ChrW(If(K >= Keys.A AndAlso K <= Keys.Z, K + 32, K))))
        End If
        Invoke("Isla_KeyUp", Form, New KeyEventArgs(K))
        Tick(Ticks)
    End Sub

    Public ReadOnly Property Mode() As Dispmode
        Get
            Return Value("MyMode")
        End Get
    End Property

    Public ReadOnly Property Hero() As MapCursor
        Get
            Return Value("Self")
        End Get
    End Property

    ' Skips the intro and plays Event 1 to its end, paging each caption with Enter.
    Public Sub StartPlaying()
        Press(Keys.Space)
        RunEvent()
    End Sub

    ' Runs the clock until no event is active, answering each caption with Enter and each
    ' prompt with Answer.
    Public Sub RunEvent(Optional ByVal Answer As Keys = Keys.Y)
        For I As Integer = 1 To 5000
            If Form.IsDisposed OrElse Value("ActiveEvent") = 0 Then Return
            If Value("Caption") IsNot Nothing Then Press(If(Value("IsPrompt"), Answer, Keys.Enter), 0)
            Tick()
        Next
        Throw New Exception("Event " & Value("ActiveEvent").ToString & " did not end")
    End Sub

    ' Puts the hero on a tile of the map and lets the clock settle.
    Public Sub Place(ByVal MapID As Integer, ByVal X As Integer, ByVal Y As Integer)
        Invoke("LoadMap", MapID)
        Hero.MoveTo(New TileLocation(X, Y))
        Invoke("SetOccupants")
        Dim Map As MapGrid = Value("Map")
        Map.DrawMap16(Value("MapGFX"), Value("Tileset"))
    End Sub

    ' From (X, Y) of map MapID one step D onto an exit, then the fade to the linked map.
    Public Sub Arrive(ByVal MapID As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal D As Keys)
        Place(MapID, X, Y)
        StepHero(D)
        Assert.Equal(Dispmode.FadeToNextMap, Mode)
        Tick(29)
    End Sub

    ' One step: the arrow pressed, then the clock until the step is done.
    Public Sub StepHero(ByVal D As Keys, Optional ByVal Shift As Boolean = False)
        Invoke("Isla_KeyDown", Form, New KeyEventArgs(If(Shift, D Or Keys.Shift, D)))
        Invoke("Isla_KeyUp", Form, New KeyEventArgs(D))
        Tick(5)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Form.IsDisposed Then Form.Dispose()
    End Sub
End Class
