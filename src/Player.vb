''' <summary>
''' Plays one stream at a time through the FMOD system and channel held in Variable_global.
''' mPlayStatu is 0 while playing and 2 after a stop or init.
''' </summary>
Public Class Player
    ' propriete de la classe
    Private mPlayPath As String
    Private mPan As Single = 0
    ' Kept here so that FMOD's end callback lives as long as the channel.
    Private mPlayEndCallback As FMOD_CHANNEL_CALLBACK = AddressOf ChannelEnd

    'Declaration des evenements
    Public Event PlayEnd()
    Public Event StatuChange()
    Public Event Erreur()

#Region "Propriétés"
    'Description du control dans l'explorateur d'objet
    <System.ComponentModel.DescriptionAttribute("Chemin de la chanson a lire")> _
    Public Property PlayPath() As String
        Get
            Return mPlayPath
        End Get
        Set(ByVal Value As String)
            mPlayPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Clamped to -1..1. It is applied now if a channel exists, otherwise on the next PlayerPlay.
    ''' </summary>
    Public Property Pan() As Single
        Get
            Return mPan
        End Get
        Set(ByVal Value As Single)
            Select Case Value
                Case Is < -1
                    mPan = -1
                Case Is > 1
                    mPan = 1
                Case Else
                    mPan = Value
            End Select

            If Variable_global.channel <> 0 Then
                FMOD_Channel_SetPan(Variable_global.channel, mPan)
            End If
        End Set
    End Property
#End Region

#Region "Procedure du player"
    ''' <summary>
    ''' With no channel it does nothing and raises no StatuChange. A channel that already finished
    ''' is not stopped again, but its handle is still cleared.
    ''' </summary>
    Public Sub PlayerStop()
        Dim Retour As Integer
        If Variable_global.channel <> 0 Then
            FMOD_Channel_IsPlaying(Variable_global.channel, Retour)
            If Retour = 1 Then
                If Variable_global.channel <> 0 Then
                    FMOD_Channel_Stop(Variable_global.channel)
                End If
            End If
            Variable_global.channel = 0
            Variable_global.mPlayStatu = 2
            RaiseEvent StatuChange()
        End If
    End Sub

    ''' <summary>
    ''' An empty or Nothing path stops the current song and plays nothing, since VB compares Nothing
    ''' equal to "".
    ''' </summary>
    Public Sub PlayerPlay()
        'si deja en marche on arete la lecture
        If Variable_global.channel <> 0 Then PlayerStop()

        'si pas de chaine a lire on arete la
        If mPlayPath = "" Then Exit Sub

        ' The previous song's stream is released before the new one is opened.
        If Variable_global.Sound <> 0 Then ERRCHECK(FMOD_Sound_Release(Variable_global.Sound))

        'On lance la lecture
        Dim result As FMOD_RESULT = FMOD_System_CreateStream(Variable_global.system_Renamed, mPlayPath, FMOD_MODE.FMOD_2D Or FMOD_MODE.FMOD_SOFTWARE, Variable_global.Sound)
        ERRCHECK(result)
        If result <> FMOD_RESULT.FMOD_OK Then Exit Sub

        ' FMOD_CHANNEL_FREE lets FMOD pick the channel and writes its handle into
        ' Variable_global.channel. Pan can only be set after this.
        result = FMOD_System_PlaySound(Variable_global.system_Renamed, FMOD_CHANNELINDEX.FMOD_CHANNEL_FREE, Variable_global.Sound, 0, Variable_global.channel)
        ERRCHECK(result)

        'on applique a la nouvelle chanson le pan choisi
        result = FMOD_Channel_SetPan(Variable_global.channel, mPan)

        ' FMOD calls ChannelEnd from System_Update once the song has played to its end.
        result = FMOD_Channel_SetCallback(Variable_global.channel, FMOD_CHANNEL_CALLBACKTYPE.FMOD_CHANNEL_CALLBACKTYPE_END, mPlayEndCallback, 0)
        ERRCHECK(result)

        Variable_global.mPlayStatu = 0

        RaiseEvent StatuChange()
    End Sub

    Public Function InitPlayer() As Boolean
        Dim version As Integer

        Dim result As FMOD_RESULT
        result = FMOD_System_Create(Variable_global.system_Renamed)
        ERRCHECK(result)

        result = FMOD_System_GetVersion(Variable_global.system_Renamed, version)
        ERRCHECK(result)

        ' Exact match: any other version, newer too, gets the message, but initialisation carries
        ' on.
        If (version <> &H42407) Then
            MsgBox("Error!  You are using an old version of FMOD " & Hex(version) & ". This program requires " & Hex(&H42407))
        End If

        ' Up to 32 channels may play at once.
        result = FMOD_System_Init(Variable_global.system_Renamed, 32, FMOD_INITFLAGS.FMOD_INIT_NORMAL, 0)
        ERRCHECK(result)

        'On initialise le statu du lecteur
        Variable_global.mPlayStatu = 2

        ' Always True; failures show only through ERRCHECK.
        Return True
    End Function
#End Region

#Region "Procedure utilitaire"
    Private Function ChannelEnd(ByVal channel As Integer, ByVal type As FMOD_CHANNEL_CALLBACKTYPE, ByVal command As Integer, ByVal commanddata1 As Integer, ByVal commanddata2 As Integer) As FMOD_RESULT
        RaiseEvent PlayEnd()
        Return FMOD_RESULT.FMOD_OK
    End Function

    Private Sub ERRCHECK(ByRef result As FMOD_RESULT)
        If result <> FMOD_RESULT.FMOD_OK Then
            Dim myrep As MsgBoxResult = MsgBox("FMOD error! (" & CInt(result) & ") " & FMOD_ErrorString(result))
            'En cas d'erreur on arrete tout
            If myrep Then
                RaiseEvent Erreur()       'Declanche l'evenement initialisatoin
            End If
        End If
    End Sub
#End Region

End Class
