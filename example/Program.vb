Module Program
    ' Plays each WAV file named on the command line in turn, printing its length and position.
    Sub Main(args As String())
        If args.Length = 0 Then
            Console.WriteLine("Usage: mono example.exe song.wav [another.wav ...]")
            Return
        End If
        Dim player As New csCompactMusicLibrary.csCompactMusicLibrary()
        For Each file In args
            player.fileToPlay = file
            Console.WriteLine(file & ": length " & player.formatDuration)
            player.playMusic()
            While player.isPlaying
                Thread.Sleep(1000)
                Console.WriteLine("  position " & player.formatPosition)
            End While
            Console.WriteLine("  end of song: " & player.endOfSong)
        Next
        player.closeAudioDevices()
    End Sub
End Module
