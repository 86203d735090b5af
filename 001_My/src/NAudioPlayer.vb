' Plays one WAV file through NAudio: the constructor opens the file, wraps it in a WaveChannel32
' for volume and seeking, and hands that to a DirectSoundOut device. Every other method checks
' bWorking first, so a player whose construction failed does nothing and returns zero or False.
' isPlaying does not ask the device; it infers playback from whether the reader's position moves
' between successive calls, so it has to be polled.
Imports NAudio.Wave

Public Class NAudioPlayer

    Private wfr As WaveFileReader
    Private wc As WaveChannel32
    Private dso As DirectSoundOut
    ''' <summary>
    ''' Reader position seen by the previous isPlaying call, used to detect movement.
    ''' </summary>
    Private oldPos As Long = 0

    ''' <summary>
    ''' Grows by 10 on each isPlaying poll that sees no movement, up to 100; reset by play and by
    ''' any observed movement.
    ''' </summary>
    Public stoppedTime As Double = 0
    Public bWorking As Boolean = False
    Public length As Integer


    Public Sub New(s As String)
        Try

            wfr = New WaveFileReader(s)
            wc = New WaveChannel32(wfr)
            dso = New DirectSoundOut()
            dso.Init(wc)

            ' Total duration in whole milliseconds, e.g. a 2.5 s file gives 2500.
            length = wc.TotalTime.TotalMilliseconds

            bWorking = True

        Catch
            ' bWorking stays False here, which turns every other method into a no-op.
            If wfr IsNot Nothing Then wfr.Dispose()
        End Try
    End Sub

    Public Sub setVolume(dVolumeMulti As Double)
        If bWorking = False Then Return

        wc.Volume = dVolumeMulti
    End Sub

    Public Function getVolume() As Double
        If bWorking = False Then Return 0

        Return wc.Volume
    End Function

    Public Sub play(Optional bFromBeginning As Boolean = True)
        If bWorking = False Then Return
        If wc.Volume > 0 Then
            ' Play resumes from the current position unless bFromBeginning rewinds first.
            If bFromBeginning = True Then wc.Seek(0, IO.SeekOrigin.Begin)

            dso.Play()
        End If
        stoppedTime = 0
    End Sub

    Public Function getPosition() As Integer
        If bWorking = False Then Return 0
        Return wfr.CurrentTime.TotalMilliseconds
    End Function

    Public Sub seek(pos As Integer)
        If bWorking = False Then Return
        ' pos is in milliseconds, e.g. 1500 seeks to 1.5 s.
        wc.CurrentTime = New TimeSpan(0, 0, 0, 0, pos)
    End Sub

    Public Sub pausePlay()
        If bWorking = False Then Return
        dso.Pause()
    End Sub

    Public Sub stopPlay()
        If bWorking = False Then Return
        dso.Stop()
    End Sub

    Public Function isPlaying() As Boolean
        If bWorking = False Then Return False

        ' A position of 0 counts as not playing even if it differs from oldPos.
        Dim bActuallyPlaying = ((wfr.Position <> 0) AndAlso (wfr.Position <> oldPos))
        oldPos = wfr.Position

        If bActuallyPlaying = False Then
            If stoppedTime < 100 Then stoppedTime += 10
        Else
            stoppedTime = 0
        End If

        ' Reports stopped only after 10 consecutive polls without movement (10 × 10 = 100), so
        ' short stalls still read as playing.
        Return (stoppedTime < 100)
    End Function

End Class
