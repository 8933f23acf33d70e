''' <summary>
''' Plays one sound file. The file is read when the player is created; the output device is
''' opened on the first play.
''' </summary>
Public Class NIBSoundPlayer
    Private reader As NAudio.Wave.WaveFileReader
    Private waveOut As NAudio.Wave.WaveOutEvent

    Public Sub New(ByVal sFile As String)
        reader = New NAudio.Wave.WaveFileReader(sFile)
    End Sub

    ''' <summary>
    ''' bFromStart rewinds the sound first, so a sound played again (or still playing) starts
    ''' over instead of going on from where it stopped.
    ''' </summary>
    Public Sub play(ByVal bFromStart As Boolean)
        Try
            If bFromStart Then reader.Position = 0
            If waveOut Is Nothing Then
                waveOut = New NAudio.Wave.WaveOutEvent()
                waveOut.Init(reader)
            End If
            waveOut.Play()
        Catch
            ' No output device: the sound is skipped and the device is tried again next time.
            waveOut = Nothing
        End Try
    End Sub
End Class
