Public Class csCompactMusicLibrary
    Dim t As New TimeSpan()

#Region "Win32 API"
    Private Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer
#End Region


#Region "Public Properties"
    ReadOnly Property endOfSong() As Boolean
        Get
            ' Both values are zero before a file is open or at the very start, so this guard stops
            ' "0 >= 0" from reporting a finished song.
            Return (Not (positionInMS = 0 Or durationInMS = 0)) AndAlso (positionInMS >= durationInMS)
        End Get
    End Property

    Private _fileToPlay As String = Nothing
    Property fileToPlay() As String
        Get
            Return _fileToPlay
        End Get
        Set(ByVal Value As String)
            ' The quotes keep paths with spaces as a single MCI argument. The getter returns this
            ' quoted form.
            _fileToPlay = ControlChars.Quote & Trim(Value) & ControlChars.Quote
            'unload current song
            mciSendString("close song", 0, 0, 0)
            'and now load new song
            mciSendString("open " & fileToPlay & " alias song", 0, 0, 0)

        End Set
    End Property

    Private _playSpeed As Int32 = 0
    Property playSpeed() As Int32
        Get
            'status song speed
            Dim sSpeed As String = Space(128)
            mciSendString("status song speed", sSpeed, 128, 0)
            ' Val reads the leading number of the space-padded reply, and an empty or failed reply
            ' gives 0.
            Return Val(sSpeed)

        End Get
        Set(ByVal Value As Int32)
            'try to set play speed - only slightly will work 
            mciSendString("set song speed " & Value, "", 0, 0)
        End Set
    End Property

    Property volumeLevel() As Int32
        Get
            'volume is 0 - 1000
            Dim sLevel As String = Space(128)
            mciSendString("status song volume", sLevel, 128, 0)
            Return Val(sLevel)

        End Get
        Set(ByVal Value As Int32)
            'set volume - 0 to 1000
            mciSendString("setaudio song volume to " & Value, 0, 0, 0)      'beware - sone devices do not support changing volume :-)

        End Set
    End Property

    ReadOnly Property positionInMS() As Int32
        Get
            'returns only as string
            Dim sPosition As String = Space(128)
            ' The position is reported in the current time format, so milliseconds is set on every
            ' read.
            mciSendString("set song time format milliseconds", 0, 0, 0)
            mciSendString("status song position", sPosition, 128, 0)
            Return Val(sPosition)
        End Get
    End Property

    ReadOnly Property positionInSec() As Int32
        Get
            ' The division gives a Double that rounds to the nearest even integer. For example,
            ' 199600 ms gives 200.
            Return (positionInMS / 1000)
        End Get
    End Property

 Private _muteOutput As Boolean = False
    Property muteSoundOutput() As Boolean
        Get
            'shows current state
            'True -> Muted
            Return _muteOutput
        End Get
        Set(ByVal Value As Boolean)
            'mute / unmute audio
            'True -> Mute
            If Value Then
                mciSendString("set song audio all off", 0, 0, 0)
                ' The flag records the request and is not read back from the device.
                _muteOutput = Value
            Else
                mciSendString("set song audio all on", 0, 0, 0)
                _muteOutput = Value
            End If

        End Set
    End Property
#End Region

#Region "Public Methods"
    Sub changePositionTo(ByVal theSecond As Int32)
        'goto position
        'theSecond - new position
        Try
            ' Values above 2147483 seconds overflow here and end up in the Catch below.
            theSecond *= 1000      'as milisec
            If isPlaying Then
                'to change playing song position must be path play from
                mciSendString("play song from " & theSecond, 0, 0, 0)
            Else
                mciSendString("seek song to " & theSecond, 0, 0, 0)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


    End Sub

    Sub closeAudioDevices()
        'clears all 
        Try
            ' This closes every MCI device this application opened, not only the song alias.
            mciSendString("close all", 0, 0, 0)
        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Sub stopPlay()
        'stop play
        Try
            If isPlaying Then
                mciSendString("stop song", 0, 0, 0)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Sub pausePlay()
        'pause
        Try
            If isPlaying Then
                mciSendString("pause song", 0, 0, 0)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Sub playMusic()
        'play
        Try
            ' MCI errors come back as return codes, not exceptions, so they pass silently.
            mciSendString("play song", 0, 0, 0)
        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Sub resumePlay()
        'resume 
        Try
            mciSendString("resume song", 0, 0, 0)
        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
#End Region

#Region "Private Methods"
    ReadOnly Property currentStatus() As String
        Get
            'current mode of the audio device
            ' 
            '"playing", "paused", "stopped", "seeking", "not ready", "open"

            Dim sStatus As String = Space(128)
            mciSendString("status song mode", sStatus, 128, 0)
            ' The reply ends at its NUL; the buffer keeps its length, so the padding follows it.
            Return Trim(Split(sStatus, ControlChars.NullChar)(0))

        End Get
    End Property

    ReadOnly Property isPlaying() As Boolean
        Get
            'check, if the song is playing at current moment
            Dim sStatus As String = Space(128)
            mciSendString("status song mode", sStatus, 128, 0)
            If Trim(Split(sStatus, ControlChars.NullChar)(0)) = "playing" Then Return True Else Return False

        End Get
    End Property
 ReadOnly Property durationInMS() As Int32
        Get
            'status song length
            Dim songLengthInMS As String = Space(128)
            ' This relies on the milliseconds format that positionInMS sets.
            mciSendString("status song length", songLengthInMS, 128, 0)
            Return Val(songLengthInMS)

        End Get
    End Property

    ReadOnly Property formatDuration() As String
        Get
            'format output - for easier reading
            Return TimeSpan.FromSeconds(durationInSec).ToString()
        End Get
    End Property

    ReadOnly Property formatPosition() As String
        Get
            'format output - for easier reading
            Return TimeSpan.FromSeconds(positionInSec).ToString()
        End Get
    End Property

    ReadOnly Property durationInSec() As Int32
        Get
            Return durationInMS / 1000
        End Get
    End Property
#End Region

End Class
