''' <summary>
''' The FMOD handles that Player and FmodSpectrum share, and the player's status: 0 while playing,
''' 2 after a stop or InitPlayer.
''' </summary>
Public Module Variable_global
    Public system_Renamed As Integer
    Public channel As Integer
    Public Sound As Integer
    Public mPlayStatu As Integer
End Module
