''' <summary>
''' Enumerations with explicit numeric values for editor lifecycle stages, waveform background image
''' placement, player states, and export range and quality choices.
''' </summary>
Public Enum enumEditorState
    None = 0
    InitializeStarted = 1
    InitializeDone = 2
    LoadFileStarted = 3
    ''' <summary>
    ''' Wave analysis is numbered inside file loading, between LoadFileStarted and LoadFileDone.
    ''' </summary>
    WaveAnalysisStart = 4
    LoadFileDone = 5
    SoundEditStarted = 6
    SoundEditDone = 7
    SoundExportStarted = 8
    SoundExportDone = 9
    [Error] = 10
End Enum

Public Enum enumWaveBackgroundImageMode
    TOPLEFT = 0
    CENTER = 1
    STRETCH = 2
End Enum


Public Enum enumPlayerState
    PLAYINGALL = 0
    PLAYINGRANGE = 1
    PAUSED = 2
    STOPPED = 3
End Enum

Public Enum enumExportRange
    FullLength = 0
    SelectedRange = 1
End Enum

Public Enum enumExportQuality
    High = 0
    Standard = 1
    Low = 2
End Enum
