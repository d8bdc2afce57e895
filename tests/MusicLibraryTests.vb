''' <summary>
''' Exercises the player against silent WAV files that are written into a temporary folder unique to
''' each test instance. Each test builds a file with MakeWav, assigns it to fileToPlay, then drives
''' the player and reads its properties back. xUnit creates a new class instance for every test, so
''' each test gets its own folder and player. Dispose closes the audio devices and then deletes the
''' folder.
''' </summary>
Public Class MusicLibraryTests
    Implements IDisposable

    ''' <summary>
    ''' The GUID in "N" form, 32 hex digits without hyphens, keeps folders from separate instances
    ''' or runs apart.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "music tests " & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly player As New Global.csCompactMusicLibrary.csCompactMusicLibrary()

    ' Writes a silent WAV file of the given length: 8000 Hz, one channel, 8 bits, so 8 bytes a ms.
    Private Function MakeWav(name As String, milliseconds As Integer) As String
        Dim file = Path.Combine(folder, name)
        Using writer As New BinaryWriter(IO.File.Create(file))
            ' ToCharArray makes BinaryWriter write the bare tags, since a String would get a
            ' length prefix. The RIFF size is 36 plus the data bytes: "WAVE" (4), the fmt header
            ' (8), the fmt body (16) and the data header (8).
            writer.Write("RIFF".ToCharArray()) : writer.Write(36 + milliseconds * 8) : writer.Write("WAVEfmt ".ToCharArray())
            ' The fmt body holds PCM format 1, one channel, a rate of 8000 samples a second, and a
            ' byte rate of 8000 × 1 channel × 1 byte.
            writer.Write(16) : writer.Write(CShort(1)) : writer.Write(CShort(1)) : writer.Write(8000) : writer.Write(8000)
            ' A block align of 1 byte and 8 bits a sample mean one byte per sample.
            writer.Write(CShort(1)) : writer.Write(CShort(8)) : writer.Write("data".ToCharArray()) : writer.Write(milliseconds * 8)
            ' For unsigned 8-bit PCM, 128 is the midpoint, so every sample is silence. For
            ' example, 3400 ms gives 27200 bytes.
            writer.Write(Enumerable.Repeat(CByte(128), milliseconds * 8).ToArray())
        End Using
        Return file
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The devices are closed first because the open song lives in the folder that is deleted
        ' next.
        player.closeAudioDevices()
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Sub LoadingASongReportsItsLength()
        player.fileToPlay = MakeWav("first song.wav", 3400)
        Assert.Equal(3400, player.durationInMS)
        Assert.Equal(3, player.durationInSec)
        ' 3400 ms is 3.4 s, which appears as 3 whole seconds in both the number and the text.
        Assert.Equal("00:00:03", player.formatDuration)
    End Sub

    <Fact>
    Sub PlayPauseResumeAndStopShowInTheStatus()
        player.fileToPlay = MakeWav("song.wav", 5000)
        player.playMusic()
        Assert.Equal("playing", player.currentStatus) : Assert.True(player.isPlaying)
        player.pausePlay()
        Assert.Equal("paused", player.currentStatus) : Assert.False(player.isPlaying)
        player.resumePlay()
        Assert.Equal("playing", player.currentStatus) : Assert.True(player.isPlaying)
        player.stopPlay()
        Assert.Equal("stopped", player.currentStatus) : Assert.False(player.isPlaying)
    End Sub

    <Fact>
    Sub ChangingThePositionSeeksWhileStoppedAndPlaysOnWhilePlaying()
        player.fileToPlay = MakeWav("song.wav", 10000)
        player.changePositionTo(4)
        Assert.Equal(4000, player.positionInMS) : Assert.Equal("stopped", player.currentStatus)
        player.playMusic()
        player.changePositionTo(8)
        ' The range allows for playback moving on between the seek and the read.
        Assert.True(player.isPlaying) : Assert.InRange(player.positionInMS, 8000, 9000)
    End Sub

    <Fact>
    Sub ThePositionRisesWhilePlayingUntilTheEndOfTheSong()
        player.fileToPlay = MakeWav("song.wav", 1000)
        player.playMusic()
        Dim before = player.positionInMS
        Thread.Sleep(100)
        Assert.True(player.positionInMS > before)
        Assert.False(player.endOfSong)
        ' The 100 ms and 1000 ms sleeps add up to more than the 1000 ms song, so it must have
        ' finished.
        Thread.Sleep(1000)
        Assert.True(player.endOfSong) : Assert.False(player.isPlaying)
        Assert.Equal("00:00:01", player.formatPosition)
    End Sub

    <Fact>
    Sub TheVolumeSetIsReadBack()
        player.fileToPlay = MakeWav("song.wav", 1000)
        player.volumeLevel = 400
        Assert.Equal(400, player.volumeLevel)
    End Sub

    <Fact>
    Sub TheSpeedSetIsReadBack()
        player.fileToPlay = MakeWav("song.wav", 1000)
        player.playSpeed = 1500
        Assert.Equal(1500, player.playSpeed)
    End Sub

    <Fact>
    Sub MuteFollowsWhatWasSet()
        player.fileToPlay = MakeWav("song.wav", 1000)
        player.muteSoundOutput = True
        Assert.True(player.muteSoundOutput)
        player.muteSoundOutput = False
        Assert.False(player.muteSoundOutput)
    End Sub

    <Fact>
    Sub ClosingLeavesNoSong()
        player.fileToPlay = MakeWav("song.wav", 1000)
        player.closeAudioDevices()
        Assert.Equal(0, player.durationInMS) : Assert.Equal("", player.currentStatus)
    End Sub

    <Fact>
    Sub NothingOpenIsNotTheEndOfASong()
        Assert.False(player.endOfSong)
    End Sub

    <Fact>
    Sub PauseAndStopDoNothingUnlessPlaying()
        player.fileToPlay = MakeWav("song.wav", 5000)
        player.pausePlay()
        Assert.Equal("stopped", player.currentStatus)
        player.playMusic() : player.pausePlay() : player.stopPlay()
        ' Stop while paused is ignored, so the status stays "paused".
        Assert.Equal("paused", player.currentStatus)
    End Sub

    <Fact>
    Sub LoadingAnotherFileReplacesTheOpenSong()
        player.fileToPlay = MakeWav("first.wav", 2000)
        player.playMusic()
        player.fileToPlay = MakeWav("second.wav", 3000)
        Assert.Equal(3000, player.durationInMS) : Assert.False(player.isPlaying)
        ' A missing file still replaces the open song, which leaves nothing loaded and a duration
        ' of 0.
        player.fileToPlay = Path.Combine(folder, "missing.wav")
        player.playMusic()
        Assert.False(player.isPlaying) : Assert.Equal(0, player.durationInMS)
    End Sub
End Class
