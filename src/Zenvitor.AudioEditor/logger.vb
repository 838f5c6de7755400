' Creates the shared Log from Config.LogFile on first access and runs its Check once before
' returning it.
Imports Zenvitor.CommUtilities
Public Class Logger
    Private Shared m_log As Log = Nothing

    Friend Shared ReadOnly Property Log() As Log
        Get
            If m_log Is Nothing Then
                m_log = New Log(Config.LogFile, "20170223")
                m_log.Check()
            End If
            Return m_log
        End Get
    End Property
End Class
