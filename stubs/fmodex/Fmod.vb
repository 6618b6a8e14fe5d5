' Stand-in for the native FMOD Ex sound system (4.24.07): only the members GarbeVel calls, in the
' forms it calls them, and FMOD_System_SetSoftwareFormat for an output of more than two channels,
' as a surround speaker setup gives. It decodes WAV files for real (NAudio), plays each channel
' silently against the clock, and computes the spectrum of what plays with an FFT of the real
' samples. It has no sound device behind it.
Imports System.Diagnostics
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports NAudio.Dsp
Imports NAudio.Wave

Public Enum FMOD_RESULT
    FMOD_OK = 0
    FMOD_ERR_FILE_NOTFOUND
    FMOD_ERR_FORMAT
    FMOD_ERR_INVALID_HANDLE
    FMOD_ERR_INVALID_PARAM
End Enum

<Flags()> Public Enum FMOD_MODE
    FMOD_2D = 1
    FMOD_SOFTWARE = 2
End Enum

Public Enum FMOD_CHANNELINDEX
    FMOD_CHANNEL_FREE = 0
End Enum

Public Enum FMOD_CHANNEL_CALLBACKTYPE
    FMOD_CHANNEL_CALLBACKTYPE_END = 0
End Enum

Public Delegate Function FMOD_CHANNEL_CALLBACK(ByVal channel As Integer, ByVal type As FMOD_CHANNEL_CALLBACKTYPE, ByVal command As Integer, ByVal commanddata1 As Integer, ByVal commanddata2 As Integer) As FMOD_RESULT

Public Enum FMOD_INITFLAGS
    FMOD_INIT_NORMAL = 0
End Enum

Public Enum FMOD_SOUND_FORMAT
    FMOD_SOUND_FORMAT_NONE = 0
    FMOD_SOUND_FORMAT_PCMFLOAT
End Enum

Public Enum FMOD_DSP_RESAMPLER
    FMOD_DSP_RESAMPLER_NOINTERP = 0
End Enum

Public Enum FMOD_DSP_FFT_WINDOW
    FMOD_DSP_FFT_WINDOW_TRIANGLE = 1
End Enum

Public Module Fmod
    Private Const FmodVersion As Integer = &H42407
    Private Const OutputRate As Integer = 44100

    Private Class SoundSystem
        Public ReadOnly Channels As New List(Of Channel)
        Public OutputChannels As Integer = 2
    End Class

    Private Class SoundData
        Public Samples()() As Single   ' one array a channel of the file
        Public Rate As Integer
    End Class

    Private Class Channel
        Public Owner As SoundSystem
        Public Sound As SoundData
        Public ReadOnly Clock As New Stopwatch
        Public Pan As Single
        Public Handle As Integer
        Public OnEnd As FMOD_CHANNEL_CALLBACK
        Public Command As Integer

        ' Index in the sound of the sample that plays now.
        Public Function Position() As Long
            Return CLng(Math.Floor(Clock.Elapsed.TotalSeconds * Sound.Rate))
        End Function

        Public Function Playing() As Boolean
            Return Owner.Channels.Contains(Me) AndAlso Position() < Sound.Samples(0).Length
        End Function
    End Class

    ' Handle n is Objects(n - 1); 0 is no object.
    Private ReadOnly Objects As New List(Of Object)

    Private Function NewHandle(ByVal item As Object) As Integer
        Objects.Add(item)
        Return Objects.Count
    End Function

    Private Function Find(Of T As Class)(ByVal handle As Integer) As T
        If handle < 1 OrElse handle > Objects.Count Then Return Nothing
        Return TryCast(Objects(handle - 1), T)
    End Function

    ' Does work on the channel that handle names, or answers that there is none.
    Private Function OnChannel(ByVal handle As Integer, ByVal work As Action(Of Channel)) As FMOD_RESULT
        Dim target As Channel = Find(Of Channel)(handle)
        If target Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        work(target)
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_System_Create(ByRef system As Integer) As FMOD_RESULT
        system = NewHandle(New SoundSystem)
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_System_GetVersion(ByVal system As Integer, ByRef version As Integer) As FMOD_RESULT
        If Find(Of SoundSystem)(system) Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        version = FmodVersion
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_System_Init(ByVal system As Integer, ByVal maxchannels As Integer, ByVal flags As FMOD_INITFLAGS, ByVal extradriverdata As Integer) As FMOD_RESULT
        If Find(Of SoundSystem)(system) Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        Return FMOD_RESULT.FMOD_OK
    End Function

    ''' <summary>Decodes the whole WAV file; the mode is always 2D software here.</summary>
    Public Function FMOD_System_CreateStream(ByVal system As Integer, ByVal name As String, ByVal mode As FMOD_MODE, ByRef sound As Integer) As FMOD_RESULT
        sound = 0
        If Find(Of SoundSystem)(system) Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        If Not IO.File.Exists(name) Then Return FMOD_RESULT.FMOD_ERR_FILE_NOTFOUND
        Dim decoded As New SoundData
        Try
            Using reader As New WaveFileReader(name)
                Dim count As Integer = reader.WaveFormat.Channels
                Dim frames As Integer = CInt(reader.SampleCount)
                Dim all(frames * count - 1) As Single
                Dim done As Integer = 0, got As Integer = 1
                Dim samples As ISampleProvider = reader.ToSampleProvider()
                While done < all.Length AndAlso got > 0
                    got = samples.Read(all, done, all.Length - done)
                    done += got
                End While
                ReDim decoded.Samples(count - 1)
                For c As Integer = 0 To count - 1
                    ReDim decoded.Samples(c)(frames - 1)
                    For f As Integer = 0 To frames - 1
                        decoded.Samples(c)(f) = all(f * count + c)
                    Next
                Next
                decoded.Rate = reader.WaveFormat.SampleRate
            End Using
        Catch
            Return FMOD_RESULT.FMOD_ERR_FORMAT
        End Try
        sound = NewHandle(decoded)
        Return FMOD_RESULT.FMOD_OK
    End Function

    ''' <summary>Starts a new channel, unless paused, whatever channelid asks.</summary>
    Public Function FMOD_System_PlaySound(ByVal system As Integer, ByVal channelid As FMOD_CHANNELINDEX, ByVal sound As Integer, ByVal paused As Integer, ByRef channel As Integer) As FMOD_RESULT
        channel = 0
        Dim owner As SoundSystem = Find(Of SoundSystem)(system)
        If owner Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        Dim played As SoundData = Find(Of SoundData)(sound)
        If played Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_PARAM
        Dim started As New Channel With {.Owner = owner, .Sound = played}
        owner.Channels.Add(started)
        If paused = 0 Then started.Clock.Start()
        started.Handle = NewHandle(started)
        channel = started.Handle
        Return FMOD_RESULT.FMOD_OK
    End Function

    ''' <summary>Keeps only the number of output channels, 2 until it is set.</summary>
    Public Function FMOD_System_SetSoftwareFormat(ByVal system As Integer, ByVal samplerate As Integer, ByVal format As FMOD_SOUND_FORMAT, ByVal numoutputchannels As Integer, ByVal maxinputchannels As Integer, ByVal resamplemethod As FMOD_DSP_RESAMPLER) As FMOD_RESULT
        Dim owner As SoundSystem = Find(Of SoundSystem)(system)
        If owner Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        owner.OutputChannels = numoutputchannels
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_System_GetSoftwareFormat(ByVal system As Integer, ByRef samplerate As Integer, ByRef format As FMOD_SOUND_FORMAT, ByRef numoutputchannels As Integer, ByRef maxinputchannels As Integer, ByRef resamplemethod As FMOD_DSP_RESAMPLER, ByRef bits As Integer) As FMOD_RESULT
        Dim owner As SoundSystem = Find(Of SoundSystem)(system)
        If owner Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        samplerate = OutputRate
        format = FMOD_SOUND_FORMAT.FMOD_SOUND_FORMAT_PCMFLOAT
        numoutputchannels = owner.OutputChannels
        maxinputchannels = 2
        resamplemethod = FMOD_DSP_RESAMPLER.FMOD_DSP_RESAMPLER_NOINTERP
        bits = 32
        Return FMOD_RESULT.FMOD_OK
    End Function

    ''' <summary>
    ''' Writes numvalues magnitudes, from spectrumarray on, of the FFT of the 2 x numvalues
    ''' samples from the current position, mixed for output channel channeloffset (0 left, 1
    ''' right). A full-scale sine gives about 1.0 at its bin.
    ''' </summary>
    Public Function FMOD_System_GetSpectrum(ByVal system As Integer, ByRef spectrumarray As Single, ByVal numvalues As Integer, ByVal channeloffset As Integer, ByVal windowtype As FMOD_DSP_FFT_WINDOW) As FMOD_RESULT
        Dim owner As SoundSystem = Find(Of SoundSystem)(system)
        If owner Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        Dim size As Integer = 2 * numvalues
        Dim m As Integer = CInt(Math.Log(size, 2))
        Dim mix(size - 1) As Single
        For Each playing As Channel In owner.Channels
            If Not playing.Playing() Then Continue For
            ' Pan -1 silences output channel 1, +1 output channel 0.
            Dim gain As Single = Math.Min(1.0F, If(channeloffset = 0, 1.0F - playing.Pan, 1.0F + playing.Pan))
            Dim source() As Single = playing.Sound.Samples(Math.Min(channeloffset, playing.Sound.Samples.Length - 1))
            Dim start As Long = playing.Position()
            For k As Integer = 0 To size - 1
                Dim index As Long = start + CLng(Math.Floor(k * CDbl(playing.Sound.Rate) / OutputRate))
                If index < source.Length Then mix(k) += gain * source(CInt(index))
            Next
        Next
        Dim bins(size - 1) As Complex
        Dim windowSum As Double = 0
        For k As Integer = 0 To size - 1
            Dim w As Double = 1.0
            If windowtype = FMOD_DSP_FFT_WINDOW.FMOD_DSP_FFT_WINDOW_TRIANGLE Then w = 1.0 - Math.Abs(2.0 * k / (size - 1) - 1.0)
            bins(k).X = CSng(mix(k) * w)
            windowSum += w
        Next
        ' NAudio's forward FFT divides by size; 2 counts the mirrored half, size / windowSum undoes
        ' the window's loss.
        FastFourierTransform.FFT(True, m, bins)
        For i As Integer = 0 To numvalues - 1
            Dim magnitude As Double = Math.Sqrt(bins(i).X * bins(i).X + bins(i).Y * bins(i).Y)
            Unsafe.Add(spectrumarray, i) = CSng(2.0 * magnitude * size / windowSum)
        Next
        Return FMOD_RESULT.FMOD_OK
    End Function

    ''' <summary>
    ''' Frees the channels that have played to their end and calls their end callback. A stopped
    ''' channel is already freed, so it calls none.
    ''' </summary>
    Public Function FMOD_System_Update(ByVal system As Integer) As FMOD_RESULT
        Dim owner As SoundSystem = Find(Of SoundSystem)(system)
        If owner Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        For Each ended As Channel In owner.Channels.FindAll(Function(c) Not c.Playing())
            owner.Channels.Remove(ended)
            If ended.OnEnd IsNot Nothing Then ended.OnEnd(ended.Handle, FMOD_CHANNEL_CALLBACKTYPE.FMOD_CHANNEL_CALLBACKTYPE_END, ended.Command, 0, 0)
        Next
        Return FMOD_RESULT.FMOD_OK
    End Function

    ''' <summary>Keeps the channel's end callback, the only type there is here.</summary>
    Public Function FMOD_Channel_SetCallback(ByVal channel As Integer, ByVal type As FMOD_CHANNEL_CALLBACKTYPE, ByVal callback As FMOD_CHANNEL_CALLBACK, ByVal command As Integer) As FMOD_RESULT
        Return OnChannel(channel, Sub(target)
                                      target.OnEnd = callback
                                      target.Command = command
                                  End Sub)
    End Function

    Public Function FMOD_Channel_SetPan(ByVal channel As Integer, ByVal pan As Single) As FMOD_RESULT
        Return OnChannel(channel, Sub(target) target.Pan = pan)
    End Function

    Public Function FMOD_Channel_IsPlaying(ByVal channel As Integer, ByRef isplaying As Integer) As FMOD_RESULT
        Dim target As Channel = Find(Of Channel)(channel)
        If target Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        isplaying = If(target.Playing(), 1, 0)
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_Channel_Stop(ByVal channel As Integer) As FMOD_RESULT
        Return OnChannel(channel, Sub(target) target.Owner.Channels.Remove(target))
    End Function

    ''' <summary>Frees the decoded sound and stops the channels that play it; its handle is invalid after.</summary>
    Public Function FMOD_Sound_Release(ByVal sound As Integer) As FMOD_RESULT
        Dim released As SoundData = Find(Of SoundData)(sound)
        If released Is Nothing Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        For Each playing As Channel In Objects.OfType(Of Channel)().Where(Function(c) c.Sound Is released)
            playing.Owner.Channels.Remove(playing)
        Next
        Objects(sound - 1) = Nothing
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_ErrorString(ByVal errcode As FMOD_RESULT) As String
        Select Case errcode
            Case FMOD_RESULT.FMOD_OK : Return "No errors."
            Case FMOD_RESULT.FMOD_ERR_FILE_NOTFOUND : Return "File not found."
            Case FMOD_RESULT.FMOD_ERR_FORMAT : Return "Unsupported file or audio format."
            Case FMOD_RESULT.FMOD_ERR_INVALID_HANDLE : Return "An invalid object handle was used."
            Case FMOD_RESULT.FMOD_ERR_INVALID_PARAM : Return "An invalid parameter was passed to this function."
            Case Else : Return "Unknown error."
        End Select
    End Function
End Module
