' Stand-in for Managed DirectX's Microsoft.DirectX.AudioVideoPlayback.Audio, a sound device that
' is not to be had here. It keeps its own playing state and position and plays nothing.
Namespace Microsoft.DirectX.AudioVideoPlayback
Public Class Audio
    Private Mode As Integer ' 0 stopped, 1 playing
    Private Pos As Double

    Public Event Ending As EventHandler
    Public Event Pausing As EventHandler
    Public Event Starting As EventHandler
    Public Event Stopping As EventHandler
    Public Event Disposing As EventHandler

    Public Shared Function FromFile(ByVal fileName As String, ByVal autoRun As Boolean) As Audio
        Dim A As New Audio
        A.Open(fileName, autoRun)
        Return A
    End Function

    Public Sub Open(ByVal fileName As String, ByVal autoRun As Boolean)
        Mode = 0
        Pos = 0
        If autoRun Then Play()
    End Sub

    Public Sub Play()
        Mode = 1
        RaiseEvent Starting(Me, EventArgs.Empty)
    End Sub

    Public Sub [Stop]()
        Mode = 0
        RaiseEvent Stopping(Me, EventArgs.Empty)
    End Sub

    Public Property CurrentPosition() As Double
        Get
            Return Pos
        End Get
        Set(ByVal Value As Double)
            Pos = Value
        End Set
    End Property

    Public ReadOnly Property Playing() As Boolean
        Get
            Return Mode = 1
        End Get
    End Property

    Public ReadOnly Property Stopped() As Boolean
        Get
            Return Mode = 0
        End Get
    End Property
End Class
End Namespace
