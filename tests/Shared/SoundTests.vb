Imports System.IO
Imports System.Threading

Public Class SoundTests
    Inherits TestGame

    ''' <summary>Writes ms milliseconds of silence as 8 kHz mono 16-bit PCM WAV.</summary>
    Private Shared Function Wav(ms As Integer) As String
        ' At 8000 samples per second and 2 bytes per sample, each millisecond is 16 bytes, so 1000
        ' ms gives 16000 data bytes and a RIFF size of 36 + 16000.
        Dim data As Integer = 16 * ms
        Using w As New BinaryWriter(File.Create("Scripts/s.wav"))
            w.Write("RIFF".ToCharArray()) : w.Write(36 + data) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(16000)
            w.Write(CShort(2)) : w.Write(CShort(16)) : w.Write("data".ToCharArray()) : w.Write(data)
            w.Write(New Byte(data - 1) {})
        End Using
        Return ".\Scripts\s.wav"
    End Function

    Private Shared Function Unique() As String
        ' A fresh alias per call keeps players from sharing one, except where a test reuses a name
        ' on purpose.
        Return "a" & Guid.NewGuid().ToString("N")
    End Function

    <Fact>
    Public Sub MciPlayer_Length_PlaySeekStop()
        Dim p As New SomeNativeCalls.BRIROVIASoundPlayer(Wav(1000), Unique())
        ' In a fresh folder, building the player leaves bUseNaudio2=0 in the main ini.
        Assert.Contains("bUseNaudio2=0", File.ReadAllText(mainIni))
        Assert.Equal(1000, p.getLength())
        Assert.Equal(1000, p.lenght)
        p.play()
        Thread.Sleep(30)
        ' The range is wide because the playback clock runs on its own during the 30 ms sleep.
        Assert.InRange(p.getPosition(), 20, 500)
        p.seek(700)
        Assert.Equal(700, p.getPosition())
        ' play(False) goes on from 700 instead of restarting, so after 20 ms and a stop the
        ' position is at least 710.
        p.play(False)
        Thread.Sleep(20)
        p.stopSound()
        Dim stopped As Integer = p.getPosition()
        Assert.InRange(stopped, 710, 999)
        Thread.Sleep(20)
        ' After stopSound the position no longer moves.
        Assert.Equal(stopped, p.getPosition())
        p.delete()
    End Sub

    <Fact>
    Public Sub MciPlayer_LoopTickRestartsOnlyALoopingSoundNearItsEnd()
        Dim p As New SomeNativeCalls.BRIROVIASoundPlayer(Wav(1000), Unique())
        p.seek(990)
        p.play(False)
        ' loopTick leaves a sound played without looping where it is, even 10 ms from its end.
        p.loopTick()
        Assert.InRange(p.getPosition(), 990, 1000)
        p.seek(990)
        p.playLooping(False)
        p.loopTick()
        ' The same tick restarts a looping sound near its end, putting it back near the start.
        Assert.InRange(p.getPosition(), 0, 500)
        p.delete()
    End Sub

    <Fact>
    Public Sub MciPlayer_AliasInUse_StaysSilent()
        Dim name As String = Unique()
        Dim f As String = Wav(1000)
        Dim first As New SomeNativeCalls.BRIROVIASoundPlayer(f, name)
        Dim second As New SomeNativeCalls.BRIROVIASoundPlayer(f, name)
        ' A second player opened under an alias already in use reports length 0, and its play and
        ' position calls leave the first player's sound untouched.
        Assert.Equal(0, second.getLength())
        first.seek(500)
        second.play()
        Assert.Equal(0, second.getPosition())
        Assert.Equal(500, first.getPosition())
        first.delete()
    End Sub

    <Fact>
    Public Sub SmoothSoundChange_SwitchesToTheOtherPlayerNearTheEnd()
        Dim s As New SomeNativeCalls.TSmoothSoundChange(Wav(1000), "", Unique(), Unique())
        Dim one = s.actualPlayer
        s.playLooping(0)
        ' Far from the end, loopTick keeps the same player.
        s.loopTick()
        Assert.Same(one, s.actualPlayer)
        s.playLooping(990)
        s.loopTick()
        ' Near the end, loopTick swaps players, keeping the previous one as oldPlayer and starting
        ' the new one near the beginning.
        Assert.NotSame(one, s.actualPlayer)
        Assert.Same(one, s.oldPlayer)
        Assert.InRange(s.actualPlayer.getPosition(), 0, 500)
        s.actualPlayer.delete() : s.oldPlayer.delete()
    End Sub

    <Fact>
    Public Sub NAudio_LengthSeek_PlayRewindsOnlyAboveZeroVolume()
        Dim f As String = Wav(1000)
        Dim n As New NAudioPlayer(f)
        Assert.Equal(1000, n.length)
        n.seek(400)
        Assert.Equal(400, n.getPosition())
        n.setVolume(0)
        ' At volume 0, play does not rewind, so the position stays at 400; at 0.5 it rewinds to 0.
        n.play()
        Assert.Equal(400, n.getPosition())
        n.setVolume(0.5)
        n.play()
        Assert.Equal(0, n.getPosition())
        ' With bUseNaudio2=1 in the main ini, the sound player must still report the full length
        ' and honour seek.
        File.WriteAllText(mainIni, "[general]" & vbCrLf & "bUseNaudio2=1" & vbCrLf)
        Dim p As New SomeNativeCalls.BRIROVIASoundPlayer(f, Unique())
        Assert.Equal(1000, p.getLength())
        p.seek(250)
        Assert.Equal(250, p.getPosition())
    End Sub
End Class
