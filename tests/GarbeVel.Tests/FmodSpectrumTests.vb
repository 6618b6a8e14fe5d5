''' <summary>
''' Checks the spectrum display end to end. Each test plays a generated stereo WAV with one sine per
''' channel through the hosted Player, calls DrawSpectrum, and reads the bars back as lit pixels in
''' each bar's middle column. The tones sit at the centres of FFT bins 10 and 128, so Low shows at
''' bar 4 and High at bar 14. A bar at zero proves that the other channel did not leak in. Every
''' test relies on the FMOD handles that the Hosted constructor stored in the shared module.
''' </summary>
Public Class FmodSpectrumTests
    Inherits Hosted

    <Fact>
    Public Sub EachChannelLightsItsToneOnItsOwnGraphUntilStopped()
        ' The left channel carries Low and the right carries High, so the upper graph should peak
        ' only at the low bar and the lower graph only at the high bar.
        Play(Wav(2, Low, High))
        Spectrum.DrawSpectrum()
        Dim upper = Lit(Graph("VBarGraphe1")), lower = Lit(Graph("VBarGraphe2"))
        Assert.Equal(LowBar, Array.IndexOf(upper, upper.Max()))
        Assert.Equal(0, upper(HighBar))
        Assert.Equal(HighBar, Array.IndexOf(lower, lower.Max()))
        Assert.Equal(0, lower(LowBar))

        ' Stopping removes the channel from its system, so GetSpectrum mixes nothing and both
        ' graphs go dark.
        Player.PlayerStop()
        Spectrum.DrawSpectrum()
        Assert.Equal(0, Lit(Graph("VBarGraphe1")).Sum() + Lit(Graph("VBarGraphe2")).Sum())
    End Sub

    <Fact>
    Public Sub ASurroundOutputShowsItsFirstTwoChannels()
        ' Before playing, a new system with six output channels, as a surround setup reports,
        ' replaces the one in the shared handle.
        FMOD_System_Create(Variable_global.system_Renamed)
        FMOD_System_SetSoftwareFormat(Variable_global.system_Renamed, 44100, FMOD_SOUND_FORMAT.FMOD_SOUND_FORMAT_PCMFLOAT, 6, 2, FMOD_DSP_RESAMPLER.FMOD_DSP_RESAMPLER_NOINTERP)
        FMOD_System_Init(Variable_global.system_Renamed, 32, FMOD_INITFLAGS.FMOD_INIT_NORMAL, 0)
        Play(Wav(2, Low, High))
        Spectrum.DrawSpectrum()
        Dim lower = Lit(Graph("VBarGraphe2"))
        ' Channel 1 still lands on the lower graph, so only the first two output channels are
        ' drawn.
        Assert.Equal(HighBar, Array.IndexOf(lower, lower.Max()))
    End Sub

    <Fact>
    Public Sub ModesPickTheChannelsOfTheFirstGraph()
        Play(Wav(2, Low, High))
        ' Mode 0 shows both tones on the first graph, mode 1 only the left one and mode 2 only the
        ' right one. More than 40 lit pixels marks a clearly raised bar.
        Dim shown = Function(mode As Integer) As Integer()
                        Spectrum.ModeSpectre = mode
                        Spectrum.DrawSpectrum()
                        Return Lit(Graph("VBarGraphe1"))
                    End Function
        Dim both = shown(0), left = shown(1), right = shown(2)
        Assert.True(both(LowBar) > 40 AndAlso both(HighBar) > 40)
        Assert.True(left(LowBar) > 40 AndAlso left(HighBar) = 0)
        Assert.True(right(LowBar) = 0 AndAlso right(HighBar) > 40)
    End Sub

    <Fact>
    Public Sub ZoomSetsTheFullScale()
        Play(Wav(2, Low, High, 0.2F))
        Dim level = Function(zoom As Integer) As Integer
                        Spectrum.ZoomSpectre = zoom
                        Spectrum.DrawSpectrum()
                        Return Lit(Graph("VBarGraphe1"))(LowBar)
                    End Function
        ' Own peak: the top; full scale: a fifth; 1/4: four fifths. A segment is 2 pixels.
        Assert.InRange(level(-1), 54, 56)
        ' A full bar is 56 pixels, so a fifth of it is about 11 and four fifths is about 45. The
        ' ranges allow a segment or two of slack.
        Assert.InRange(level(0), 8, 12)
        Assert.InRange(level(4), 42, 46)
    End Sub

    <Fact>
    Public Sub SimpleModeDrawsThePicture()
        ' With Riche off, the control draws into the picSpectrum image instead of the bar graphs.
        Spectrum.Riche = False
        Play(Wav(2, Low, High))
        Dim picture = Function(mode As Integer) As Bitmap
                          Spectrum.ModeSpectre = mode
                          Spectrum.DrawSpectrum()
                          Return CType(CType(Spectrum.Controls("picSpectrum"), PictureBox).Image, Bitmap)
                      End Function
        Dim green = Color.GreenYellow.ToArgb(), black = Color.Black.ToArgb()
        ' Mode 3: channel 0 rises from the bottom edge, channel 1 from the middle line.
        Dim split = picture(3)
        Assert.Equal(New Size(512, 200), split.Size)
        ' In column 10 (low tone), green appears at y 150 but not at y 50. In column 128 (high
        ' tone), the reverse holds, which places each channel in its own half.
        Assert.Equal({green, black, green, black}, {split.GetPixel(10, 150).ToArgb(), split.GetPixel(10, 50).ToArgb(), split.GetPixel(128, 50).ToArgb(), split.GetPixel(128, 150).ToArgb()})
        Dim right = picture(2)
        ' Mode 2 draws only the right channel over the full height. Nothing is drawn at the low
        ' tone's column, even near the bottom, while the high tone reaches up to y 20.
        Assert.Equal({black, green}, {right.GetPixel(10, 190).ToArgb(), right.GetPixel(128, 20).ToArgb()})
    End Sub

    <Fact>
    Public Sub ModeIsClampedAndTheLayoutFollowsTheGraphs()
        Dim upper = Graph("VBarGraphe1"), lower = Graph("VBarGraphe2")
        ' 7 is clamped to 3, which stacks both graphs; the requested 500 x 400 is then overridden
        ' by the graphs' own layout.
        Spectrum.ModeSpectre = 7
        Spectrum.Size = New Size(500, 400)
        Assert.Equal(3, Spectrum.ModeSpectre)
        Assert.True(lower.Visible)
        Assert.Equal(New Size(upper.Width, 2 * upper.Height), Spectrum.Size)
        Assert.Equal(New Point(0, upper.Height), lower.Location)

        ' -2 is clamped to 0, which hides the lower graph and shrinks the control to the upper
        ' one.
        Spectrum.ModeSpectre = -2
        Assert.Equal(0, Spectrum.ModeSpectre)
        Assert.False(lower.Visible)
        Assert.Equal(upper.Size, Spectrum.Size)

        ' In picture mode, the picture takes the whole requested size and the graphs are hidden.
        Spectrum.Riche = False
        Spectrum.Size = New Size(300, 300)
        Dim picture = Spectrum.Controls("picSpectrum")
        Assert.Equal({True, False}, {picture.Visible, upper.Visible})
        Assert.Equal(Spectrum.Size, picture.Size)
    End Sub

    <Fact>
    Public Sub AFailedCallShowsItsErrorAndRaisesErreur()
        Dim errors As Integer
        AddHandler Spectrum.Erreur, Sub() errors += 1
        ' -1 is below every valid handle, so the FMOD calls fail with FMOD_ERR_INVALID_HANDLE.
        Variable_global.system_Renamed = -1
        Dim shown = Messages(AddressOf Spectrum.DrawSpectrum)
        Dim code = FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        Assert.Equal("FMOD error! (" & CInt(code) & ") " & FMOD_ErrorString(code), shown(0))
        ' Erreur must fire once for each message box that is shown.
        Assert.Equal(shown.Count, errors)
    End Sub
End Class
