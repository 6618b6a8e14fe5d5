''' <summary>
''' Tests the bar graph alone, hosted in its own form at the size FmodSpectrum uses. It checks that
''' affiche clamps the given levels array in place to 0..1000 and lights segments in proportion, in
''' CouleurBas, with unlit segments in CouleurBasGris. It also checks that the peak marker, drawn in
''' orange, outlasts a drop of the levels only for a long enough TempMaintiend, and that a resize
''' snaps to whole segments.
''' </summary>
Public Class VbarGrapheTests
    Implements IDisposable

    Private ReadOnly Host As New Form

    ' Hosts the graph at the size FmodSpectrum gives it: bars of 16 x 2 pixels.
    Private Function Shown(ByVal graph As GarbeVel.VbarGraphe) As GarbeVel.VbarGraphe
        ' 346 x 90 gives each bar 28 segments of 2 pixels, 56 pixels in all.
        graph.Size = New Size(346, 90)
        Host.Controls.Add(graph)
        Host.Show()
        Return graph
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
    End Sub

    <Fact>
    Public Sub AfficheClampsLevelsInPlaceAndLightsThemInItsColours()
        Dim graph = Shown(New GarbeVel.VbarGraphe With {.Bloquage = False, .CouleurBas = Color.Red, .CouleurBasGris = Color.Blue})
        Dim levels(19) As Integer
        levels(0) = -5 : levels(1) = 2000 : levels(2) = 500
        graph.affiche(levels)
        Assert.Equal({0, 1000, 500}, levels.Take(3))
        ' 28 segments of 2 pixels: none, all, and half of them lit.
        Assert.Equal({0, 56, 28}, Hosted.Pixels(graph, Color.Red).Take(3))
        ' Lit and unlit pixels of each bar add up to the full 56.
        Assert.Equal({56, 0, 28}, Hosted.Pixels(graph, Color.Blue).Take(3))
    End Sub

    <Fact>
    Public Sub PeakHoldsForItsTimeThenFalls()
        Dim held = Shown(New GarbeVel.VbarGraphe With {.TempMaintiend = 1000})
        Dim brief = Shown(New GarbeVel.VbarGraphe With {.TempMaintiend = 5})
        Dim full = Enumerable.Repeat(1000, 20).ToArray()
        held.affiche(full.ToArray())
        brief.affiche(full.ToArray())
        Hosted.Pump(200)
        held.affiche(New Integer(19) {})
        brief.affiche(New Integer(19) {})
        Hosted.Pump(1500)
        ' With a 1000 ms hold, the marker is still drawn after the levels drop, 2 pixels in each
        ' of the 20 bars; with 5 ms, it is gone.
        Assert.Equal(40, Hosted.Pixels(held, Color.Orange).Sum())
        Assert.Equal(0, Hosted.Pixels(brief, Color.Orange).Sum())
    End Sub

    <Fact>
    Public Sub ResizeSnapsToWholeSegments()
        Dim graph = Shown(New GarbeVel.VbarGraphe)
        ' 90 is already whole segments, so a taller request falls back to it.
        graph.Size = New Size(346, 100)
        Assert.Equal(New Size(346, 90), graph.Size)
        graph.Size = New Size(500, 180)
        ' A larger request is rounded to its own whole-segment size, not scaled from 346 x 90.
        Assert.Equal(New Size(507, 175), graph.Size)
    End Sub
End Class
