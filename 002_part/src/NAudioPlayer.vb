' Plays one WAV file through DirectSound by chaining NAudio's file reader, a 32-bit channel that
' carries volume and seeking, and the output device. bWorking is set only after all three are
' built; until then every other member does nothing or returns a default. isPlaying infers
' playback from reader movement between its calls, so it must be polled, and play resets that
' tracking.
Imports NAudio.Wave
Imports NAudio
Imports GTA
Imports GTA.Math

Public Class NAudioPlayer
    Dim wfr As WaveFileReader
    Dim wc As WaveChannel32
    Dim dso As DirectSoundOut
    Dim oldPos As Long = 0
    Public stoppedTime As Double = 0
    Public bWorking As Boolean = False
    Public length As Integer

    Public Sub New(ByVal s As String)
        Try

            wfr = New WaveFileReader(s)
            wc = New WaveChannel32(wfr)
            dso = New DirectSoundOut()
            dso.Init(wc)
            length = wc.TotalTime.TotalMilliseconds
            bWorking = True
        Catch
            If wfr IsNot Nothing Then wfr.Dispose()
        End Try
    End Sub

    Public Sub setVolume(ByVal dVolumeMulti As Double)
        If Not bWorking Then
            Exit Sub
        End If
        wc.Volume = CSng(dVolumeMulti)
    End Sub
    Public Function getVolume() As Double
        If Not bWorking Then
            Return 0
        End If

        Return wc.Volume
    End Function

    ''' <summary>
    ''' Sound starts only when the volume is above zero; at zero the call only clears stoppedTime.
    ''' </summary>
    Public Sub play(Optional ByVal bFromBeginning As Boolean = True)
        If Not bWorking Then
            Exit Sub
        End If
        If wc.Volume > 0 Then
            If bFromBeginning Then
                wc.Seek(0, IO.SeekOrigin.Begin)
            End If
            dso.Play()
        End If

        stoppedTime = 0

    End Sub
    Public Function getPosition() As Integer
        If Not bWorking Then
            Return 0
        End If
        Return wfr.CurrentTime.TotalMilliseconds
    End Function
    Public Sub seek(ByVal pos As Integer)
        If Not bWorking Then
            Exit Sub
        End If
        wc.CurrentTime = New TimeSpan(0, 0, 0, 0, pos)
    End Sub
    Public Sub pausePlay()
        If Not bWorking Then
            Exit Sub
        End If
        dso.Pause()
    End Sub
    Public Sub stopPlay()
        If Not bWorking Then
            Exit Sub
        End If
        dso.Stop()
    End Sub
    Public Function isPlaying() As Boolean
        If Not bWorking Then
            Return False
        End If
        ' Each call without movement adds 10 to stoppedTime, so ten such polls in a row (90
        ' becoming 100) return False; a position of 0 also counts as not moving.
        Dim playing As Boolean = wfr.Position <> 0 And (wfr.Position <> oldPos)
        oldPos = wfr.Position
        If Not playing Then
            If stoppedTime < 100 Then
                stoppedTime += 10
            End If
        Else
            stoppedTime = 0
        End If
        Return stoppedTime < 100
    End Function

End Class
