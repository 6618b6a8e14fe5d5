Imports NAudio.Wave

' The FMOD handles live in one shared module, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A shown form hosting an FmodSpectrum, and a Player whose sound system is started.
''' </summary>
Public MustInherit Class Hosted
    Implements IDisposable

    ' Tones at the centre of FFT bins 10 and 128, which fold into bars 4 and 14.
    Protected Const Low As Double = 10 * 44100 / 1024, LowBar As Integer = 4
    Protected Const High As Double = 128 * 44100 / 1024, HighBar As Integer = 14

    Protected ReadOnly Host As New Form
    Protected ReadOnly Spectrum As New GarbeVel.FmodSpectrum
    Protected ReadOnly Player As New GarbeVel.Player
    Private ReadOnly Songs As New List(Of String)

    Protected Sub New()
        Host.Controls.Add(Spectrum)
        Host.Show()
        Player.InitPlayer()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Player.PlayerStop()
        Host.Dispose()
        Songs.ForEach(AddressOf IO.File.Delete)
    End Sub

    Protected Function Graph(ByVal name As String) As GarbeVel.VbarGraphe
        Return CType(Spectrum.Controls(name), GarbeVel.VbarGraphe)
    End Function

    Protected Sub Play(ByVal path As String)
        Player.PlayPath = path
        Player.PlayerPlay()
    End Sub

    ''' <summary>Writes a stereo WAV at 44100 Hz, one sine in each channel; Dispose deletes it.</summary>
    Protected Function Wav(ByVal seconds As Double, ByVal leftHz As Double, ByVal rightHz As Double, Optional ByVal amplitude As Single = 0.9F) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".wav")
        Songs.Add(path)
        Using writer As New WaveFileWriter(path, New WaveFormat(44100, 16, 2))
            For n As Integer = 0 To CInt(seconds * 44100) - 1
                writer.WriteSample(amplitude * CSng(Math.Sin(2 * Math.PI * leftHz * n / 44100)))
                writer.WriteSample(amplitude * CSng(Math.Sin(2 * Math.PI * rightHz * n / 44100)))
            Next
        End Using
        Return path
    End Function

    ''' <summary>Per bar, the lit pixels in its middle column.</summary>
    Public Shared Function Lit(ByVal graph As GarbeVel.VbarGraphe) As Integer()
        Return Pixels(graph, graph.CouleurBas)
    End Function

    Public Shared Function Pixels(ByVal graph As GarbeVel.VbarGraphe, ByVal colour As Color) As Integer()
        Dim counts(19) As Integer
        Using picture As New Bitmap(graph.Width, graph.Height)
            graph.DrawToBitmap(picture, New Rectangle(0, 0, graph.Width, graph.Height))
            For bar As Integer = 0 To 19
                Dim x As Integer = CInt((bar + 0.5) * picture.Width / 20)
                For y As Integer = 0 To picture.Height - 1
                    If picture.GetPixel(x, y).ToArgb() = colour.ToArgb() Then counts(bar) += 1
                Next
            Next
        End Using
        Return counts
    End Function

    ''' <summary>Runs action, closing each message box it shows; returns their texts.</summary>
    Public Shared Function Messages(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Using closer As New Timer With {.Interval = 50}
            AddHandler closer.Tick, Sub()
                                        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                            Dim text = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                            If text Is Nothing Then Continue For
                                            texts.Add(CStr(text.GetValue(box)))
                                            box.Close()
                                        Next
                                    End Sub
            closer.Start()
            action()
        End Using
        Return texts
    End Function

    ''' <summary>Lets the form's timers run for the given time.</summary>
    Public Shared Sub Pump(ByVal milliseconds As Integer)
        Dim clock = Diagnostics.Stopwatch.StartNew()
        While clock.ElapsedMilliseconds < milliseconds
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
    End Sub
End Class
