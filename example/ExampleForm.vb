''' <summary>
''' Plays the WAV file named by the first argument and shows its spectrum; closes at the song's end.
''' </summary>
Public Class ExampleForm
    Inherits Form

    Private ReadOnly Spectrum As New GarbeVel.FmodSpectrum
    Private WithEvents Player As New GarbeVel.Player
    Private WithEvents Refresher As New Timer With {.Interval = 25}

    Public Shared Sub Main(ByVal args() As String)
        Application.Run(New ExampleForm(If(args.Length > 0, args(0), "")))
    End Sub

    Public Sub New(ByVal path As String)
        Text = "GarbeVel"
        AutoSize = True
        Controls.Add(Spectrum)
        Player.InitPlayer()
        Player.PlayPath = path
        Player.PlayerPlay()
        Refresher.Start()
    End Sub

    Private Sub Refresher_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Refresher.Tick
        Spectrum.DrawSpectrum()
    End Sub

    Private Sub Player_PlayEnd() Handles Player.PlayEnd
        Close()
    End Sub
End Class
