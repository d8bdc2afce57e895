Public Class MusicLibraryTests
    Implements IDisposable

    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "music tests " & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly player As New Global.csCompactMusicLibrary.csCompactMusicLibrary()

    ' Writes a silent WAV file of the given length: 8000 Hz, one channel, 8 bits, so 8 bytes a ms.
    Private Function MakeWav(name As String, milliseconds As Integer) As String
        Dim file = Path.Combine(folder, name)
        Using writer As New BinaryWriter(IO.File.Create(file))
            writer.Write("RIFF".ToCharArray()) : writer.Write(36 + milliseconds * 8) : writer.Write("WAVEfmt ".ToCharArray())
            writer.Write(16) : writer.Write(CShort(1)) : writer.Write(CShort(1)) : writer.Write(8000) : writer.Write(8000)
            writer.Write(CShort(1)) : writer.Write(CShort(8)) : writer.Write("data".ToCharArray()) : writer.Write(milliseconds * 8)
            writer.Write(Enumerable.Repeat(CByte(128), milliseconds * 8).ToArray())
        End Using
        Return file
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        player.closeAudioDevices()
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Sub LoadingASongReportsItsLength()
        player.fileToPlay = MakeWav("first song.wav", 3400)
        Assert.Equal(3400, player.durationInMS)
        Assert.Equal(3, player.durationInSec)
        Assert.Equal("00:00:03", player.formatDuration)
    End Sub
End Class
