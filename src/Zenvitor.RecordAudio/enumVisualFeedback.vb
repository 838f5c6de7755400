''' <summary>
''' 视觉反馈方式
''' </summary>
Public Enum enumVisualFeedback
    ''' <summary>
    ''' None is zero, so an unset value means no feedback.
    ''' </summary>
    None
    Spectrum
    VUMeter
    Custom
End Enum
