''' <summary>
''' Draws a live audio spectrum from the FMOD system held in Variable_global, either as bar graphs
''' in VBarGraphe1 and VBarGraphe2 (the rich version) or as a 512x200 bitmap in picSpectrum (the
''' simple version). DrawSpectrum is the entry point: it reads up to two channels of 512 spectrum
''' values and picks one scale max from ZoomSpectre. It then hands the data to DrawInBarGraphe or
''' DrawInPictureBox according to Riche, and finally pumps FMOD_System_Update. ModeSpectre (0 to 3)
''' chooses whether the channels are merged, shown alone or shown separately, and both ModeSpectre
''' and Riche re-lay out the child controls through SpectrumResize. FMOD errors are shown in a
''' message box and passed on as the Erreur event.
''' </summary>
Public Class FmodSpectrum

    'Donnee membre
    Private mModeSpectre As Integer = 3
    ''' <summary>
    ''' Scale zoom: -1 scales each frame to its loudest bin, 0 uses a fixed full scale of 1, and any
    ''' other value n uses 1/n, so with 4 a bin of 0.25 fills the display.
    ''' </summary>
    Private mZoomSpectre As Integer = -1
    ''' <summary>
    ''' True draws in the VBarGraphe controls and False draws in picSpectrum; it is read on every
    ''' DrawSpectrum call and by SpectrumResize.
    ''' </summary>
    Private mRiche As Boolean = True

    'Declaration des evenements
    Public Event Erreur()

    '=========================================================
    'Procedure d'initialisation du file de message
    '=========================================================
    Private Sub FmodSpectrum_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    '=========================================================
    'Procedure de modification de la taille du control
    '=========================================================
    Private Sub FmodSpectrum_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' SpectrumResize may itself set Me.Height or Me.Width, which raises this event again and
        ' re-runs the layout with the corrected size.
        SpectrumResize()
    End Sub

    '=========================================================
    'Procedure de modification de la taille des elements
    'a l'interieurs du spectre
    '=========================================================
    Private Sub SpectrumResize()

        ' The rich version shares the control between the bar graphs, and the simple version gives
        ' the whole area to picSpectrum.
        Select Case mRiche
            Case True  'Version riche
                Select Case mModeSpectre
                    Case 3  '2 spectre
                        VBarGraphe1.Width = Me.Width
                        ' Integer division halves the height, so with an odd height such as 201
                        ' each graph gets 100 and the control is trimmed to 200 below, so that the
                        ' two halves tile it exactly.
                        VBarGraphe1.Height = Me.Height \ 2

                        VBarGraphe2.Width = Me.Width
                        VBarGraphe2.Height = Me.Height \ 2

                        If Me.Height <> 2 * VBarGraphe1.Height Then
                            Me.Height = 2 * VBarGraphe1.Height
                        End If

                        ' The second graph sits directly under the first, starting at the
                        ' half-height row.
                        VBarGraphe2.Location = New Point(0, Me.Height \ 2)

                    Case Else  'Spectre unique
                        VBarGraphe1.Width = Me.Width
                        VBarGraphe1.Height = Me.Height

                        ' A single graph takes the whole height, and the control's height is made
                        ' to follow the graph's if the graph ends up at a different size.
                        If Me.Height <> VBarGraphe1.Height Then
                            Me.Height = VBarGraphe1.Height
                        End If
                End Select
                ' The control's width follows VBarGraphe1, so if the graph ends with a width other
                ' than the one requested, the control is resized to match it.
                If Me.Width <> VBarGraphe1.Width Then
                    Me.Width = VBarGraphe1.Width
                End If

            Case False  'Version simple
                ' In the simple version the bar graphs are hidden by Riche and are not resized
                ' here.
                picSpectrum.Width = Me.Width
                picSpectrum.Height = Me.Height
        End Select
    End Sub

    '=========================================================
    'Procedure de modification du mode du spectre
    '=========================================================
    Public Property ModeSpectre() As Integer
        Get
            Return mModeSpectre
        End Get
        Set(ByVal Value As Integer)
            ' Out-of-range modes are clamped, so -1 becomes 0 and 7 becomes 3; 0 merges both
            ' channels, 1 shows channel 0, 2 shows channel 1 and 3 shows both separately.
            Select Case Value
                Case Is < 0
                    mModeSpectre = 0
                Case Is > 3
                    mModeSpectre = 3
                Case Else
                    mModeSpectre = Value
            End Select

            'menu riche
            If mRiche = True Then
                ' Only mode 3 uses the second bar graph; in the simple version its visibility is
                ' left to Riche, which hides it.
                If mModeSpectre = 3 Then
                    VBarGraphe2.Visible = True
                Else
                    VBarGraphe2.Visible = False
                End If
            End If
            ' The layout changes between one and two graphs, so the sizes are recomputed before
            ' repainting.
            SpectrumResize()
            Me.Invalidate()
        End Set
    End Property

    '=========================================================
    'Procedure de modification du zoom du mode du spectre
    '=========================================================
    Public Property ZoomSpectre() As Integer
        Get
            Return mZoomSpectre
        End Get
        Set(ByVal Value As Integer)
            ' The value is stored as given and is read by the next DrawSpectrum call to choose the
            ' scale max.
            mZoomSpectre = Value
            Me.Invalidate()
        End Set
    End Property

    '=========================================================
    'Procedure de modification de la version riche du spectre
    '=========================================================
    Public Property Riche() As Boolean
        Get
            Return mRiche
        End Get
        Set(ByVal Value As Boolean)
            mRiche = Value
            If mRiche = True Then 'si version riche
                picSpectrum.Visible = False
                VBarGraphe1.Visible = True
                ' Going back to the rich version shows the second graph in mode 3 only; in other
                ' modes it stays hidden from the earlier switch to the simple version or from the
                ' mode setter.
                If mModeSpectre = 3 Then   'spectre duoaire
                    VBarGraphe2.Visible = True
                End If
            Else 'Version simple
                picSpectrum.Visible = True
                VBarGraphe1.Visible = False
                VBarGraphe2.Visible = False
            End If
            ' The two versions size different controls, so the layout is redone for the ones now
            ' visible.
            SpectrumResize()
            Me.Invalidate()
        End Set
    End Property


    '=========================================================
    'Proceudre de dessin dans la picture Box
    '=========================================================
    Private Sub DrawInPictureBox(ByRef dSpectrum(,) As Single, ByVal Numchannels As Integer, ByVal max As Single)
        'creation d'une nouvelle image
        Dim bmpTemp As New Bitmap(512, 200)

        'creation du context de dessin Hdc sur cette image
        Dim draw As Graphics = Graphics.FromImage(bmpTemp)

        'on efface en noir l'image
        draw.Clear(Color.Black)

        ' Each of the 512 bins becomes one pixel column of the bitmap, and every channel draws
        ' onto the same image.
        For channel As Integer = 0 To Numchannels - 1
            For i As Integer = 0 To 511
                ' Bins are scaled against the max shared by both channels to 0..200 pixels; for
                ' example 0.05 with max 0.1 gives 100.
                Dim height As Single = (dSpectrum(i, channel) / max) * 200.0F

                ' A bin at full scale gives 200, one past the last row, and a fixed zoom can give
                ' more, so the height is pulled back to 199.
                If (height >= 200.0F) Then height = 199.0F
                ' Heights below zero are set to 0 so that the line stays inside the image.
                If (height < 0.0F) Then height = 0.0F
                'on choisit d'affiche soit les deux spectres, soit un des deux


                Select Case mModeSpectre
                    ' Bitmap y grows downward, so a bar of height h runs from the bottom row 200
                    ' up to row 200 - h; in mode 0 both channels draw at full height over each
                    ' other, so each column shows the taller of the two.
                    Case 0
                        height = 200.0F - height

                        draw.DrawLine(Pens.GreenYellow, i, 200.0F, i, height)
                    ' Modes 1 and 2 draw only channel 0 or only channel 1 at full height; the
                    ' other channel's bins are scaled but not drawn.
                    Case 1
                        If (channel = 0) Then
                            height = 200.0F - height

                            draw.DrawLine(Pens.GreenYellow, i, 200.0F, i, height)
                        End If
                    Case 2
                        If (channel = 1) Then
                            height = 200.0F - height

                            draw.DrawLine(Pens.GreenYellow, i, 200.0F, i, height)
                        End If
                    Case 3 'Version full
                        ' Mode 3 halves each bar: channel 0 fills the lower half upward from row
                        ' 200 and channel 1 the upper half upward from row 100, so a height of 120
                        ' draws rows 200 to 140 and rows 100 to 40.
                        If (channel = 0) Then
                            height = 200.0F - height / 2.0F

                            draw.DrawLine(Pens.GreenYellow, i, 200.0F, i, height)
                        ElseIf (channel = 1) Then
                            height = 200.0F - (height / 2.0F) - 100.0F
                            draw.DrawLine(Pens.GreenYellow, i, 100.0F, i, height)
                        End If
                End Select
            Next
        Next

        'on assigne cette image ainsi modifiée en tant que nouvelle image 
        'pour la picturebox
        ' The previous image is released; the new bitmap stays in use as picSpectrum's image.
        Dim bmpOld As Image = picSpectrum.Image
        picSpectrum.Image = bmpTemp
        If bmpOld IsNot Nothing Then bmpOld.Dispose()
        ' The Graphics object only wraps bmpTemp for drawing, so it is released once the bitmap
        ' has been handed to the picture box.
        draw.Dispose()
        draw = Nothing
    End Sub

    ''' <summary>
    ''' Groups each channel's 512 bins into 20 bars by peak value, scales every bar to 0..1000 and
    ''' passes the array to VBarGraphe1 or VBarGraphe2 through affiche, according to the mode.
    ''' </summary>
    Private Sub DrawInBarGraphe(ByRef dSpectrum(,) As Single, ByVal Numchannels As Integer, ByVal max As Single)
        Dim lValeur As Single
        Dim NumChanel As Integer
        Dim NumBarre As Integer  'Numero de la barre a mettre à jour
        Dim i As Integer
        'Valeur dans chaque bande de frequence
        Dim ValeurBanque(19) As Single

        'Conversion de la valeur pour l'affichage dans le barGraph
        Dim ValueInt(19) As Integer
        ' ValueIntHaut holds channel 1's bars in mode 3, so they go to VBarGraphe2 while ValueInt
        ' stays with VBarGraphe1.
        Dim ValueIntHaut(19) As Integer

        For NumChanel = 0 To Numchannels - 1
            'on trouve la valeur maximale de chaque banque
            For NumBarre = 0 To 19
                ' Bank peaks are reset for each channel, because each channel is grouped on its
                ' own.
                ValeurBanque(NumBarre) = 0
            Next
            For i = 0 To 511
                ' Bin i maps to 42.9*i + 11, which chooses its bar: i=0 gives 11 and goes to bar
                ' 0, i=3 gives 139.7 and goes to bar 1, i=24 gives 1040.6 and goes to bar 10, and
                ' from i=233 (10006.7) on every bin falls into bar 19.
                lValeur = 42.9 * i + 11

                ' Cases are tried in order, so a value exactly on a shared bound such as 200 goes
                ' to the lower bar; bars 0 to 9 cover steps of 100 (two or three bins each) and
                ' bars 10 to 18 cover steps of 1000 (about 23 bins each).
                Select Case lValeur
                    Case Is <= 100
                        NumBarre = 0
                        ' Each bar keeps the largest bin value found in its range.
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 100 To 200
                        NumBarre = 1
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 200 To 300
                        NumBarre = 2
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 300 To 400
                        NumBarre = 3
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 400 To 500
                        NumBarre = 4
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 500 To 600
                        NumBarre = 5
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 600 To 700
                        NumBarre = 6
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 700 To 800
                        NumBarre = 7
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 800 To 900
                        NumBarre = 8
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 900 To 1000
                        NumBarre = 9
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 1000 To 2000
                        NumBarre = 10
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 2000 To 3000
                        NumBarre = 11
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 3000 To 4000
                        NumBarre = 12
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 4000 To 5000
                        NumBarre = 13
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 5000 To 6000
                        NumBarre = 14
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 6000 To 7000
                        NumBarre = 15
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 7000 To 8000
                        NumBarre = 16
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 8000 To 9000
                        NumBarre = 17
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case 9000 To 10000
                        NumBarre = 18
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                    Case Else
                        NumBarre = 19
                        If ValeurBanque(NumBarre) < dSpectrum(i, NumChanel) Then
                            ValeurBanque(NumBarre) = dSpectrum(i, NumChanel)
                        End If
                End Select
            Next

            'Ensuite affichage
            Select Case ModeSpectre
                Case 0
                    If NumChanel = 0 Then
                        ' When Variable_global.mPlayStatu is 2, as Player sets it at init and on
                        ' stop, the local arrays keep their initial zeros, so the graphs are sent
                        ' empty bars.
                        If Variable_global.mPlayStatu <> 2 Then
                            For NumBarre = 0 To 19
                                ' A bank at a quarter of max gives 250; the Single result is
                                ' rounded when it is stored in the Integer array.
                                ValueInt(NumBarre) = (ValeurBanque(NumBarre) / max) * 1000
                            Next
                        End If
                    Else
                        If Variable_global.mPlayStatu <> 2 Then
                            For NumBarre = 0 To 19
                                ' On channel 1, mode 0 keeps the higher of the two channels for
                                ' each bar, so one graph shows both.
                                If ValueInt(NumBarre) < (ValeurBanque(NumBarre) / max) * 1000 Then
                                    ValueInt(NumBarre) = (ValeurBanque(NumBarre) / max) * 1000
                                End If
                            Next
                        End If
                    End If
                    ' In mode 0 affiche runs once per channel, first with channel 0 alone and then
                    ' with the merged values.
                    VBarGraphe1.affiche(ValueInt)
                Case 1 'Spectre bas
                    If NumChanel = 0 Then
                        If Variable_global.mPlayStatu <> 2 Then
                            For NumBarre = 0 To 19
                                ValueInt(NumBarre) = (ValeurBanque(NumBarre) / max) * 1000
                            Next
                        End If

                        ' Only channel 0 reaches the graph in mode 1; the banks computed for
                        ' channel 1 are dropped.
                        VBarGraphe1.affiche(ValueInt)
                    End If
                Case 2  'Spectre haut
                    If NumChanel = 1 Then
                        If Variable_global.mPlayStatu <> 2 Then
                            For NumBarre = 0 To 19
                                ValueInt(NumBarre) = (ValeurBanque(NumBarre) / max) * 1000
                            Next
                        End If
                        ' In mode 2 only channel 1 is shown, so a mono output leaves this graph
                        ' unchanged.
                        VBarGraphe1.affiche(ValueInt)
                    End If
                Case 3  'Double Spectres
                    If NumChanel = 0 Then
                        If Variable_global.mPlayStatu <> 2 Then
                            For NumBarre = 0 To 19
                                ValueInt(NumBarre) = 0
                                ValueInt(NumBarre) = (ValeurBanque(NumBarre) / max) * 1000
                            Next
                        End If
                        ' Mode 3 sends channel 0 to VBarGraphe1 and channel 1 to VBarGraphe2, the
                        ' lower graph placed by SpectrumResize.
                        VBarGraphe1.affiche(ValueInt)
                    Else
                        If Variable_global.mPlayStatu <> 2 Then
                            For NumBarre = 0 To 19
                                ValueIntHaut(NumBarre) = 0
                                ValueIntHaut(NumBarre) = (ValeurBanque(NumBarre) / max) * 1000
                            Next
                        End If
                        VBarGraphe2.affiche(ValueIntHaut)
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Shows any result other than OK with its code and FMOD_ErrorString text; MsgBox with its
    ''' default button returns OK, which is nonzero, so Erreur is raised after each message, and the
    ''' caller then continues past the call.
    ''' </summary>
    Private Sub ERRCHECK(ByRef result As FMOD_RESULT)
        If result <> FMOD_RESULT.FMOD_OK Then
            Dim myrep As MsgBoxResult = MsgBox("FMOD error! (" & CInt(result) & ") " & FMOD_ErrorString(result))
            'En cas d'erreur on arrete tout
            If myrep Then
                RaiseEvent Erreur()       'Declanche l'evenement initialisation
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing until Player.InitPlayer has created the FMOD system, and after that reads up to
    ''' two channels and draws them against one shared scale max.
    ''' </summary>
    Public Sub DrawSpectrum()
        Dim Numchannels As Integer
        Dim result As FMOD_RESULT
        Dim data(511) As Single
        Dim dSpectrum(,) As Single
        Dim max As Single
        Dim dataC(511) As Single
        Dim channel As Integer
        Dim i As Integer


        ' Room for 512 bins of two channels; channel 1 stays at zero when only one channel is
        ' read.
        ReDim dSpectrum(511, 1)
        If Variable_global.system_Renamed <> 0 Then
            ' The number of output channels sets how many spectra are read, two at most: the
            ' views show channels 0 and 1 only.
            result = FMOD_System_GetSoftwareFormat(Variable_global.system_Renamed, 0, FMOD_SOUND_FORMAT.FMOD_SOUND_FORMAT_NONE, Numchannels, 0, FMOD_DSP_RESAMPLER.FMOD_DSP_RESAMPLER_NOINTERP, 0)
            ERRCHECK(result)
            If Numchannels > 2 Then Numchannels = 2

            For channel = 0 To Numchannels - 1
                If (channel = 0) Then
                    result = FMOD_System_GetSpectrum(Variable_global.system_Renamed, data(0), 512, channel, FMOD_DSP_FFT_WINDOW.FMOD_DSP_FFT_WINDOW_TRIANGLE)
                    ERRCHECK(result)

                    For i = 0 To 511
                        If max < data(i) Then
                            ' With zoom -1, max follows the loudest bin seen so far across both
                            ' channels; with 0 or n it takes 1 or 1/n as soon as any bin is above
                            ' it, so a silent frame leaves max at 0.
                            If mZoomSpectre = -1 Then
                                max = data(i)
                            ElseIf mZoomSpectre = 0 Then
                                max = 1.0F
                            Else
                                max = 1 / mZoomSpectre
                            End If
                        End If
                        dSpectrum(i, channel) = data(i)
                    Next
                Else
                    result = FMOD_System_GetSpectrum(Variable_global.system_Renamed, dataC(0), 512, channel, FMOD_DSP_FFT_WINDOW.FMOD_DSP_FFT_WINDOW_TRIANGLE)
                    ERRCHECK(result)

                    For i = 0 To 511
                        If (max < dataC(i)) Then
                            If mZoomSpectre = -1 Then
                                max = dataC(i)
                            ElseIf mZoomSpectre = 0 Then
                                max = 1.0F
                            Else
                                max = 1 / mZoomSpectre
                            End If
                        End If
                        dSpectrum(i, channel) = dataC(i)
                    Next
                End If
            Next

            'spectre vide : on evite la division par zero
            If max = 0 Then max = 1.0F

            ' Both draw routines divide by this max, which is at least nonzero after the check
            ' above.
            If mRiche Then
                DrawInBarGraphe(dSpectrum, Numchannels, max)
            Else
                DrawInPictureBox(dSpectrum, Numchannels, max)
            End If

            ' This also runs FMOD's channel callbacks, so each call here is a point where the
            ' Player's end-of-song callback can raise PlayEnd.
            result = FMOD_System_Update(Variable_global.system_Renamed)
            ERRCHECK(result)
        End If
    End Sub

End Class
