''' <summary>
''' Logger.
''' </summary>
Public Class Logger
    ''' <summary>
    ''' The Log.
    ''' </summary>
    Private Shared m_log As Zenvitor.CommUtilities.Log = Nothing
    ''' <summary>
    ''' Gets the Log.
    ''' </summary>
    ''' <value>The Log.</value>
    Friend Shared ReadOnly Property Log() As Zenvitor.CommUtilities.Log
        Get
            ' The log is built on first use, so Config.LogFile is read only then, and Check runs
            ' only once.
            If m_log Is Nothing Then
                m_log = New Zenvitor.CommUtilities.Log(Config.LogFile, Config.Version)
                m_log.Check()
            End If
            Return m_log
        End Get
    End Property
End Class
