' Declares the single view model instance shared by the application, plus public module-level
' settings: count limits, relative folder paths, WAV file names and TimeSpan durations.
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Module module_vm

''' <summary>
''' Built on first use of the module; init in module_main sets it as the main window's DataContext.
''' </summary>
Public ViewModel As New vm_class

Public Sub Vm_init()

End Sub

End Module

Public Module module_constants

    ''' <summary>
    ''' Fields declared without As are typed Object, and none is Const, so any code can reassign
    ''' them.
    ''' </summary>
    Public ARCO_MAX_PANELS_COUNT = 9

    Public CANTIDAD_MAXIMA_EQUIPOS = 2
    Public CANTIDAD_MAXIMA_JUGADORES = 5
    Public CANTIDAD_MAXIMA_COLORES = 5

    ''' <summary>
    ''' Relative paths resolve against the process working directory, not necessarily the executable
    ''' folder.
    ''' </summary>
    Public AVATAR_IMG_PATH As String = ".\pantallas\_common\_avatars\"
    Public FONTS_PATH As String = ".\pantallas\_common\_fonts\"
    Public AUDIO_PATH As String = ".\media\audio\"
    Public MUSICA_PATH As String = ".\media\musica\"

    Public AUDIO_FILE_CLICK As String = "button.wav"
    Public AUDIO_FILE_MATCH_START As String = "match_start.wav"
    Public AUDIO_FILE_MATCH_END As String = "match_end.wav"
    Public AUDIO_FILE_WHISTLE_1 As String = "whistle1.wav"
    Public AUDIO_FILE_GOAL_1 As String = "goal_1.wav"
    Public AUDIO_FILE_GOAL_2 As String = "goal_2.wav"
    Public AUDIO_FILE_GOAL_3 As String = "goal_3.wav"

    Public RENT_TIME_DEFAULT As TimeSpan = TimeSpan.FromMinutes(60)
    Public RENT_TIME_MINIMUM As TimeSpan = TimeSpan.FromMinutes(30)
    Public RENT_TIME_MAXIMUM As TimeSpan = TimeSpan.FromHours(24)
    Public RENT_TIME_MINIMUM_TO_ALLOW_ANOTHER_GAME As TimeSpan = TimeSpan.FromMinutes(5)

    Public GAME_GOAL_MINIMUM_DISTANCE As TimeSpan = TimeSpan.FromSeconds(5)
    Public GAME_GOAL_CANCEL_WINDOW As TimeSpan = TimeSpan.FromSeconds(60)
    Public GAME_FAULT_CANCEL_WINDOW As TimeSpan = TimeSpan.FromSeconds(60)
    Public GAME_NOT_AVAILABLE_OPACITY As Double = 0.25
    Public TIMEOUT_TIME As TimeSpan = TimeSpan.FromSeconds(60.9)

    Public POPUP_GOL_HIDE_TIME = TimeSpan.FromSeconds(10)
    Public POPUP_PENAL_HIDE_TIME = TimeSpan.FromSeconds(60.9)
End Module
