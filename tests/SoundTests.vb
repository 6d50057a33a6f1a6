Imports System.IO
Imports GTA
Imports GTA.Math
Imports Xunit

''' <summary>
''' Tests TMp3Player and THelper's 3D sounds on short silent WAV files written by Wav. The first
''' test checks duration, end and restart, and a missing file. The second places props at known
''' offsets from the gameplay camera and reads the volume and balance each player was given. It then
''' checks that update3DSoundPos restarts looped sounds and releases ended or orphaned ones. The
''' last test checks stopping one sound and clearing all.
''' </summary>
Public Class SoundTests
    ''' <summary>A silent 8 kHz mono WAV of the given length.</summary>
    Private Shared Function Wav(g As StandInGame, seconds As Double) As String
        Dim file As String = g.ScriptFile("sound.wav")
        ' 8000 one-byte samples per second. For example, 0.3 s gives n = 2400.
        Dim n As Integer = CInt(8000 * seconds)
        Using w As New BinaryWriter(IO.File.Create(file))
            ' A RIFF size of 36 + n covers the rest of the header plus the data: 2436 for n =
            ' 2400.
            w.Write("RIFF".ToCharArray()) : w.Write(36 + n) : w.Write("WAVEfmt ".ToCharArray())
            ' A 16-byte fmt chunk: PCM (1), one channel, 8000 Hz, 8000 bytes per second, 1 byte
            ' per block, 8 bits per sample.
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000) : w.Write(CShort(1)) : w.Write(CShort(8))
            ' 8-bit WAV samples are unsigned, so 128 is the silent midpoint.
            w.Write("data".ToCharArray()) : w.Write(n) : w.Write(Enumerable.Repeat(CByte(128), n).ToArray())
        End Using
        Return file
    End Function

    <Fact>
    Public Sub APlayerPlaysAFileForItsLengthAndRestartsAfterTheEnd()
        Using g As New StandInGame()
            Dim p As New TMp3Player()
            p.openMedia(Wav(g, 0.3))
            ' Compared to 3 decimal places.
            Assert.Equal(0.3, p.getDuration(), 3)
            p.playMedia(True)
            Threading.Thread.Sleep(100)
            Assert.False(p.hasEnded())
            ' 400 ms after starting, a 0.3 s file should have ended. The next playMedia call
            ' should start it again near position 0.
            Threading.Thread.Sleep(300)
            Assert.True(p.hasEnded())
            p.playMedia(False)
            Assert.False(p.hasEnded())
            Assert.True(p.getPosition() < 0.1)

            Dim missing As New TMp3Player()
            ' Opening a file that does not exist is expected to leave filename empty.
            missing.openMedia(g.ScriptFile("none.wav"))
            Assert.Equal("", missing.filename)
        End Using
    End Sub

    <Fact>
    Public Sub ASoundFollowsTheDistanceAndSideOfItsSource()
        Using g As New StandInGame()
            Dim file As String = Wav(g, 0.3)
            Dim cam As Vector3 = GameplayCamera.Position
            Dim right As Prop = World.CreateProp(New Model("prop_barrel_01a"), cam + New Vector3(30, 0, 0), False, False)
            Dim left As Prop = World.CreateProp(New Model("prop_barrel_01a"), cam + New Vector3(-75, 0, 0), False, False)
            Dim far As Prop = World.CreateProp(New Model("prop_barrel_01a"), cam + New Vector3(0, 200, 0), False, False)
            ' Expected results by placement. 30 units to the right gives volume -400 and balance
            ' 2000. 75 units to the left gives -1000 and -2000. 200 units ahead, beyond the 150
            ' range, gives -10000.
            Dim near As THelper.T3DSoundPlayer = THelper.play3DSound(file, right, False, 1, 150, False)
            Dim half As THelper.T3DSoundPlayer = THelper.play3DSound(file, left, True, 1, 150, False)
            Dim silent As THelper.T3DSoundPlayer = THelper.play3DSound(file, far, False, 1, 150, False)
            Dim volume, balance As Integer
            near.player.basicAudio.get_Volume(volume)
            Assert.Equal(-400, volume)
            near.player.basicAudio.get_Balance(balance)
            Assert.Equal(2000, balance)
            half.player.basicAudio.get_Volume(volume)
            Assert.Equal(-1000, volume)
            half.player.basicAudio.get_Balance(balance)
            Assert.Equal(-2000, balance)
            silent.player.basicAudio.get_Volume(volume)
            Assert.Equal(-10000, volume)

            ' Past its end a looped sound starts again and the others are released.
            Threading.Thread.Sleep(400)
            THelper.update3DSoundPos()
            Assert.Null(near.player.basicAudio)
            Assert.Null(silent.player.basicAudio)
            Assert.False(half.player.hasEnded())
            left.Delete()
            THelper.update3DSoundPos()
            Assert.Null(half.player.basicAudio)
        End Using
    End Sub

    <Fact>
    Public Sub StopPlayAndClearStopTheSounds()
        Using g As New StandInGame()
            ' A 5 s file keeps both sounds playing for the whole test.
            Dim file As String = Wav(g, 5)
            Dim a As THelper.T3DSoundPlayer = THelper.play3DSound(file, Game.Player.Character, True, 1, 150, False)
            Dim b As THelper.T3DSoundPlayer = THelper.play3DSound(file, Game.Player.Character, False, 1, 150, False)
            ' stopPlay stops only its own sound. clear3dSounds then stops the rest and drops their
            ' media control.
            a.stopPlay()
            Assert.False(a.player.bPlaying)
            Assert.True(b.player.bPlaying)
            THelper.clear3dSounds()
            Assert.False(b.player.bPlaying)
            Assert.Null(b.player.mediaControl)
        End Using
    End Sub
End Class
