''' <summary>
''' Drives the Player and checks the shared state directly: mPlayStatu (0 playing, 2 stopped), the
''' channel and sound handles, and FMOD_Channel_IsPlaying on old channel handles. Each new object
''' gets the next handle and channel handles are never cleared, so an old channel handle still
''' answers, reporting not playing once it is freed. A released sound's handle, in contrast, becomes
''' invalid.
''' </summary>
Public Class PlayerTests
    Inherits Hosted

    <Fact>
    Public Sub InitPlayerStartsTheSoundSystem()
        ' Clears the shared state so that the test sees InitPlayer set it, not what the
        ' constructor left.
        Variable_global.system_Renamed = 0
        Variable_global.mPlayStatu = 0
        Dim started As Boolean
        ' Messages would catch any error box; none may appear.
        Dim shown = Messages(Sub() started = Player.InitPlayer())
        Assert.True(started)
        Assert.Empty(shown)
        Assert.NotEqual(0, Variable_global.system_Renamed)
        Assert.Equal(2, Variable_global.mPlayStatu)
    End Sub

    <Fact>
    Public Sub PlayThenStop()
        Dim changes As Integer
        AddHandler Player.StatuChange, Sub() changes += 1
        Play(Wav(2, Low, High))
        Dim channel As Integer = Variable_global.channel, playing As Integer
        FMOD_Channel_IsPlaying(channel, playing)
        ' Starting playback raises exactly one StatuChange.
        Assert.Equal({0, 1, 1}, {Variable_global.mPlayStatu, changes, playing})

        Player.PlayerStop()
        FMOD_Channel_IsPlaying(channel, playing)
        ' Stopping clears the channel handle to 0, sets the status to 2 and raises a second
        ' StatuChange.
        Assert.Equal({2, 2, 0, 0}, {Variable_global.mPlayStatu, changes, playing, Variable_global.channel})

        ' A second stop with nothing playing raises no further StatuChange.
        Player.PlayerStop()
        Assert.Equal(2, changes)
    End Sub

    <Fact>
    Public Sub PlayStopsWhatPlaysAndAnEmptyPathOnlyStops()
        Play(Wav(2, Low, High))
        Dim first As Integer = Variable_global.channel, firstSound As Integer = Variable_global.Sound, playing As Integer
        ' A second Play stops the first channel and releases its sound.
        Play(Wav(2, High, Low))
        FMOD_Channel_IsPlaying(first, playing)
        Assert.Equal(0, playing)
        ' The first song's stream was released: its handle is no longer valid.
        Assert.Equal(FMOD_RESULT.FMOD_ERR_INVALID_HANDLE, FMOD_Sound_Release(firstSound))
        FMOD_Channel_IsPlaying(Variable_global.channel, playing)
        Assert.Equal(1, playing)

        ' An empty path only stops playback: the channel is cleared and the status becomes 2.
        Play("")
        Assert.Equal({0, 2}, {Variable_global.channel, Variable_global.mPlayStatu})
    End Sub

    <Fact>
    Public Sub AMissingFileShowsItsErrorAndRaisesErreur()
        Dim errors As Integer
        AddHandler Player.Erreur, Sub() errors += 1
        ' A fresh GUID name in the temp folder names no existing file, so CreateStream returns
        ' FMOD_ERR_FILE_NOTFOUND.
        Dim shown = Messages(Sub() Play(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".wav")))
        Dim code = FMOD_RESULT.FMOD_ERR_FILE_NOTFOUND
        Assert.Equal("FMOD error! (" & CInt(code) & ") " & FMOD_ErrorString(code), shown(0))
        Assert.Equal(shown.Count, errors)
    End Sub

    <Fact>
    Public Sub PanIsClampedAndAppliedOnPlayOrAtOnce()
        ' -5 is clamped to -1. GetSpectrum then gives output 1 a gain of 1 + pan = 0, so the lower
        ' graph stays dark.
        Player.Pan = -5
        Assert.Equal(-1.0F, Player.Pan)
        Play(Wav(2, Low, High))
        Spectrum.DrawSpectrum()
        Assert.True(Lit(Graph("VBarGraphe1"))(LowBar) > 40)
        Assert.Equal(0, Lit(Graph("VBarGraphe2")).Sum())

        ' The clamped pan of 1 reaches the playing channel at once. Output 0 gets 1 - 1 = 0, while
        ' output 1 gets min(1, 2) = 1.
        Player.Pan = 7
        Assert.Equal(1.0F, Player.Pan)
        Spectrum.DrawSpectrum()
        Assert.Equal(0, Lit(Graph("VBarGraphe1")).Sum())
        Assert.True(Lit(Graph("VBarGraphe2"))(HighBar) > 40)
    End Sub

    <Fact>
    Public Sub PlayEndIsRaisedOnceAtTheSongsEndButNotWhenStopped()
        Dim ends As Integer
        AddHandler Player.PlayEnd, Sub() ends += 1
        Dim song = Wav(0.2, Low, High)
        Play(song)
        ' A stopped channel is removed before it can end, so its end callback never runs.
        Player.PlayerStop()
        Play(song)
        ' The third Play replaces the second, so only the last run can reach its end.
        Play(song)
        ' The 20 redraws with 25 ms pumps span well over the song's 0.2 s.
        For refresh As Integer = 1 To 20
            Spectrum.DrawSpectrum()
            Pump(25)
        Next
        Assert.Equal(1, ends)
    End Sub
End Class
