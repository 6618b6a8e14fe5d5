' Draws a 20-column bar graph in which each column is a stack of 28 cells, lit from the bottom in
' proportion to a level from 0 to 1000, with an optional orange peak marker per column. affiche
' stores the levels and starts Timer1 when peak hold is on. Each tick moves the peaks and
' repaints, and the timer stops itself once every peak has fallen out of view. Resize derives the
' cell sizes, snaps the control to a size that fits them exactly, and Paint draws with those
' sizes.
Imports System.ComponentModel

Public Class VbarGraphe

#Region "Properties"

    <Category("Etat"), _
    Description("Active le maintiend du niveau max")> _
    Public Property Bloquage() As Boolean
        Get
            Return mBloquage
        End Get
        Set(ByVal value As Boolean)
            Timer1.Enabled = value
            mBloquage = value
            Me.Invalidate()
        End Set
    End Property

    <Category("Etat"), _
    Description("Temps de maintiend du niveau max, en centième de seconde")> _
    Public Property TempMaintiend() As Integer
        Get
            Return mTempMaintiend
        End Get
        Set(ByVal value As Integer)
            mTempMaintiend = value
            Me.Invalidate()
        End Set
    End Property

    <Category("Apparence"), _
    Description("Couleur des bars du bas éteintes en ARGB")> _
    Public Property CouleurBasGris() As Color
        Get
            Return mCouleurBasGris
        End Get
        Set(ByVal value As Color)
            mCouleurBasGris = value
            Me.Invalidate()
        End Set
    End Property

    <Category("Apparence"), _
    Description("Couleur des bars du bas allumées en ARGB")> _
    Public Property CouleurBas() As Color
        Get
            Return mCouleurBas
        End Get
        Set(ByVal value As Color)
            mCouleurBas = value
            Me.Invalidate()
        End Set
    End Property

#End Region

#Region "Affichage"

#Region "Variable"

    ''' <summary>
    ''' IBar is the gap between cells, HBar the cell height (twice the gap) and LBar the cell width;
    ''' all three are set in Resize and stay zero until it runs.
    ''' </summary>
    Dim HBar, LBar, IBar As Integer

    ''' <summary>
    ''' Level per column, clamped to 0 to 1000 by affiche; row 0 is the top cell.
    ''' </summary>
    Dim mNiveau(19) As Integer

    Dim mCouleurBasGris As Color = Color.FromArgb(-16734976)
    Dim mCouleurBas As Color = Color.FromArgb(-16711936)
    Dim mBloquage As Boolean = True
    Dim mTempMaintiend As Integer = 30

    ''' <summary>
    ''' Per column, Pique is the row of the peak marker, where 28 lies below the last row and so
    ''' draws nothing; Maintiend counts the ticks left before the peak starts to fall. Both start at
    ''' 0, so each peak starts on the top row.
    ''' </summary>
    Dim Pique(19) As Integer
    Dim Maintiend(19) As Integer

#End Region

    'Dessine
    Private Sub VbarGraphe_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim SBrush As New SolidBrush(Color.Green)
        Dim MaRect As Rectangle

        e.Graphics.Clear(Color.Black)

        Dim nbHBar As Integer

        For nbL = 0 To 19
            ' First lit row, with the product truncated toward zero: level 500 gives 28-14 = 14,
            ' so rows 14 to 27 are lit; level 1000 gives 0 (all lit); any level below 36 gives 28
            ' (none lit).
            nbHBar = -28 * mNiveau(nbL) \ 1000 + 28
            For nbH = 0 To 27

                If (nbH < nbHBar) Then
                    SBrush.Color = mCouleurBasGris
                Else
                    SBrush.Color = mCouleurBas
                End If

                ' The peak colour overrides both the lit and unlit colours, but only while holding
                ' is on.
                If (mBloquage And nbH = Pique(nbL)) Then
                    SBrush.Color = Color.Orange
                End If
                ' Each cell is offset by one gap at the left and top, and each column or row step
                ' is the cell size plus one gap.
                MaRect = New Rectangle(nbL * (LBar + IBar) + IBar, nbH * (HBar + IBar) + IBar, LBar, HBar)

                e.Graphics.FillRectangle(SBrush, MaRect)

            Next
        Next
        SBrush.Dispose()
    End Sub

    'Recalcul
    Private Sub VbarGraphe_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' The height holds 28 rows of HBar plus 29 gaps, 85 gaps in all, plus 5 pixels; a height
        ' of 260 gives (520-10)/85/2 = 3.
        IBar = CInt((2 * Me.Height - 10) / 85 / 2)
        HBar = IBar * 2

        LBar = CInt((Me.Width - 21 * IBar - 5) / 20)
        ' Setting Height or Width raises Resize again, but the snapped size yields the same IBar
        ' and LBar, so the second pass changes nothing.
        If Me.Height <> 2 * IBar * 42.5 + 5 Then Me.Height = CInt(2 * IBar * 42.5 + 5)
        If Me.Width <> 20 * LBar + 21 * IBar + 5 Then Me.Width = 20 * LBar + 21 * IBar + 5

    End Sub

#Region "Timer"

    'Jamais slick mais je ne sais faire autrement 
    Private Sub VbarGraphe_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        Timer1.Enabled = Me.Visible
    End Sub

    'Heureusement que le temps de refresh est de 10ms car l'action est longue
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim nbBDroit As Integer
        Dim nbBAnime As Integer
        For nbL = 0 To 19
            nbBDroit = -28 * mNiveau(nbL) \ 1000 + 28
            ' A smaller row is higher. When the level reaches or rises above the peak, the peak
            ' jumps to it and its hold restarts.
            If Pique(nbL) >= nbBDroit Then
                Pique(nbL) = nbBDroit
                Maintiend(nbL) = mTempMaintiend
            Else
                ' Once the hold has run out, the peak drops one row per tick until it reaches 28.
                If Maintiend(nbL) = 0 Then
                    If Pique(nbL) <> 28 Then
                        Pique(nbL) += 1
                        Maintiend(nbL) = 0
                    End If
                Else
                    Maintiend(nbL) -= 1
                End If
            End If
            If Pique(nbL) = 28 Then nbBAnime += 1
        Next
        ' When all 20 peaks are out of view, the timer stays stopped until affiche, Bloquage or a
        ' visibility change enables it again.
        If nbBAnime = 20 Then Timer1.Enabled = False
        Me.Invalidate()
    End Sub

#End Region


    ''' <summary>
    ''' tNiveau needs at least 20 elements. Out-of-range values are clamped in the caller's own
    ''' array, which is kept by reference, so later changes by the caller show on the next repaint.
    ''' </summary>
    Public Sub affiche(ByVal tNiveau() As Integer)
        For nb = 0 To 19
            If tNiveau(nb) < 0 Then
                tNiveau(nb) = 0
            ElseIf tNiveau(nb) > 1000 Then
                tNiveau(nb) = 1000
            End If
        Next
        mNiveau = tNiveau
        ' With holding off, the timer stays stopped and no peak moves.
        Timer1.Enabled = mBloquage
        Me.Invalidate()
    End Sub

#End Region

End Class
