Option Explicit On

Imports Microsoft.DirectX.AudioVideoPlayback

Namespace Island
''' <summary>
''' Plays music through MCI commands and short sounds through PlaySound, both in winmm.dll. The form
''' holds a Sonic2 instead.
''' </summary>
Public Class Sonic
    Private Declare Function PlaySound Lib "winmm.dll" Alias "PlaySoundA" (ByVal lpszName As String, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer

    Private Const SND_APPLICATION As Integer = &H80         '  look for application specific association

    Private Const SND_ALIAS As Integer = &H10000            '  name is a WIN.INI [sounds] entry
    Private Const SND_ALIAS_ID As Integer = &H110000        '  name is a WIN.INI [sounds] entry identifier
    Private Const SND_ASYNC As Integer = &H1                ' play asynchronously
    Private Const SND_FILENAME As Integer = &H20000         '  name is a file name
    Private Const SND_LOOP As Integer = &H8                 '  loop the sound until next sndPlaySound
    Private Const SND_MEMORY As Integer = &H4               '  lpszSoundName points to a memory file
    Private Const SND_NODEFAULT As Integer = &H2            '  silence not default, if sound not found
    Private Const SND_NOSTOP As Integer = &H10              '  don't stop any currently playing sound
    Private Const SND_NOWAIT As Integer = &H2000            '  don't wait if the driver is busy
    Private Const SND_PURGE As Integer = &H40               '  purge non-static events for task
    Private Const SND_RESOURCE As Integer = &H40004         ' name is a resource name or atom
    Private Const SND_SYNC As Integer = &H0                 ' play synchronously (default)

    Private Mfn As String = String.Empty

    ''' <summary>
    ''' Asynchronous, so it returns at once. PlaySound plays one sound at a time, so this cuts off
    ''' any sound still playing, including a looping one.
    ''' </summary>
    Public Sub PlayQuickWave(ByVal Filename As String)
        PlaySound(Filename, 0&, SND_ASYNC)
    End Sub

    Public Sub PlayQuickWave(ByVal Filename As String, ByVal PlaySoundConstants As Integer)
        PlaySound(Filename, 0&, PlaySoundConstants)
    End Sub

    ''' <summary>
    ''' The MCI alias is the file name without extension, so StopMusic can address the same device.
    ''' Only names ending in lowercase ".wav" or ".mid" are played; for any other name the current
    ''' music is still stopped.
    ''' </summary>
    Public Sub PlayMusic(ByVal Filename As String)
        Dim S As String
        Dim Temp As String

        StopMusic()
        If Filename.EndsWith(".wav") Then
            S = "OPEN """ & Filename & """ TYPE WAVEAUDIO ALIAS " & IO.Path.GetFileNameWithoutExtension(Filename)
            Temp = String.Empty
            mciSendString(S, Temp, 0, 0)
            Temp = "PLAY " & IO.Path.GetFileNameWithoutExtension(Filename) & " FROM 0"
            S = String.Empty
            mciSendString(Temp, S, 0, 0)
            ' Remembered so StopMusic knows which alias and which device type to stop.
            Me.Mfn = Filename
        ElseIf Filename.EndsWith(".mid") Then
            Temp = "OPEN """ & Filename & """ TYPE SEQUENCER ALIAS " & IO.Path.GetFileNameWithoutExtension(Filename)
            S = String.Empty
            mciSendString(Temp, S, 0, 0)
            Temp = "PLAY " & IO.Path.GetFileNameWithoutExtension(Filename) & " FROM 0"
            S = String.Empty
            mciSendString(Temp, S, 0, 0)
            Me.Mfn = Filename
        End If
    End Sub

    Public Sub StopMusic()
        Dim S As String
        Dim Temp As String

        ' Mfn is empty when no music was started, so there is nothing to stop.
        If Me.Mfn.Length > 0 Then
            If Me.Mfn.EndsWith(".wav") Then
                S = "STOP " & IO.Path.GetFileNameWithoutExtension(Me.Mfn)
                Temp = String.Empty
                mciSendString(S, Temp, 0, 0)
                Temp = "CLOSE " & IO.Path.GetFileNameWithoutExtension(Me.Mfn)
                S = String.Empty
                mciSendString(Temp, S, 0, 0)
                Me.Mfn = ""
            ElseIf Me.Mfn.EndsWith(".mid") Then
                Temp = "STOP " & IO.Path.GetFileNameWithoutExtension(Me.Mfn)
                S = String.Empty
                mciSendString(Temp, S, 0, 0)
                Temp = "CLOSE " & IO.Path.GetFileNameWithoutExtension(Me.Mfn)
                S = String.Empty
                mciSendString(Temp, S, 0, 0)
                Me.Mfn = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Also stops the music through StopMusic.
    ''' </summary>
    Public Sub Silence()
        Dim s As String = String.Empty
        PlaySound(s, 0&, SND_PURGE)
        StopMusic()
    End Sub
End Class

''' <summary>
''' Plays music through Managed DirectX Audio, which can report and seek a position. Short sounds
''' still go through PlaySound.
''' </summary>
Public Class Sonic2
    Private Declare Function PlaySound Lib "winmm.dll" Alias "PlaySoundA" (ByVal lpszName As String, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer

    Public Const SND_APPLICATION As Integer = &H80         '  look for application specific association

    Public Const SND_ALIAS As Integer = &H10000            '  name is a WIN.INI [sounds] entry
    Public Const SND_ALIAS_ID As Integer = &H110000        '  name is a WIN.INI [sounds] entry identifier
    Public Const SND_ASYNC As Integer = &H1                ' play asynchronously
    Public Const SND_FILENAME As Integer = &H20000         '  name is a file name
    Public Const SND_LOOP As Integer = &H8                 '  loop the sound until next sndPlaySound
    Public Const SND_MEMORY As Integer = &H4               '  lpszSoundName points to a memory file
    Public Const SND_NODEFAULT As Integer = &H2            '  silence not default, if sound not found
    Public Const SND_NOSTOP As Integer = &H10              '  don't stop any currently playing sound
    Public Const SND_NOWAIT As Integer = &H2000            '  don't wait if the driver is busy
    Public Const SND_PURGE As Integer = &H40               '  purge non-static events for task
    Public Const SND_RESOURCE As Integer = &H40004         ' name is a resource name or atom
    Public Const SND_SYNC As Integer = &H0                 ' play synchronously (default)

    Private Mfn As String = String.Empty
    Private WithEvents Bbx As Audio

    Public Sub PlayQuickWave(ByVal Filename As String)
        PlaySound(Filename, 0&, SND_ASYNC)
    End Sub

    Public Sub PlayQuickWave(ByVal Filename As String, ByVal PlaySoundConstants As Integer)
        PlaySound(Filename, 0&, PlaySoundConstants)
    End Sub

    ''' <summary>
    ''' Stops the current track and returns its position in seconds, or 0 if nothing was playing.
    ''' The new file starts at once because autoplay is True.
    ''' </summary>
    Public Function PlayMusic(ByVal Filename As String) As Double
        PlayMusic = StopMusic()
        ' One Audio object is reused, and later tracks are opened into it.
        If Bbx Is Nothing Then
            Bbx = Audio.FromFile(Filename, True)
        ElseIf Not Bbx.Playing Then
            Bbx.Open(Filename, True)
        End If
    End Function

    ''' <summary>
    ''' Works like PlayMusic but begins at StartAt seconds. Passing a value returned earlier resumes
    ''' a track where it stopped.
    ''' </summary>
    Public Function PlayMusic(ByVal Filename As String, ByVal StartAt As Double) As Double
        PlayMusic = StopMusic()
        If Bbx Is Nothing Then
            ' Autoplay is off so the position can be set before Play. Otherwise the track would
            ' start from 0.
            Bbx = Audio.FromFile(Filename, False)
            Bbx.CurrentPosition = StartAt
            Bbx.Play()
        ElseIf Not Bbx.Playing Then
            Bbx.Open(Filename, False)
            Bbx.CurrentPosition = StartAt
            Bbx.Play()
        End If
    End Function

    ''' <summary>
    ''' Returns 0 when there is no track or it is already stopped.
    ''' </summary>
    Public Function StopMusic() As Double
        If Not Bbx Is Nothing AndAlso Not Bbx.Stopped Then
            StopMusic = Bbx.CurrentPosition
            Bbx.Stop()
        End If
    End Function

    Public Sub Silence()
        Dim s As String = String.Empty
        PlaySound(s, 0&, SND_PURGE)
        StopMusic()
    End Sub

#Region " Audio Events "

    ''' <summary>
    ''' Rewinds and plays again whenever a track reaches its end, so every music track loops.
    ''' </summary>
    Private Sub Bbx_Ending(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Ending
        Debug.WriteLine("Ended.")
        Bbx.CurrentPosition = 0
        Bbx.Play()
    End Sub

    Private Sub Bbx_Pausing(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Pausing
        Debug.WriteLine("Paused.")
    End Sub

    Private Sub Bbx_Starting(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Starting
        Debug.WriteLine("Started.")
    End Sub

    Private Sub Bbx_Stopping(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Stopping
        Debug.WriteLine("Stopped.")
    End Sub

    Private Sub Bbx_Disposing(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Disposing
        Debug.WriteLine("Disposed.")
    End Sub

#End Region

End Class

End Namespace
