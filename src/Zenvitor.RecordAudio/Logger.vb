' Lazily creates one shared Log on first access to Logger.Log, using Config.LogFile and
' Config.Version.
Imports Zenvitor.CommUtilities
Public Class Logger
	''' <summary>
	''' The log.
	''' </summary>
	Private Shared m_log As Log = Nothing

	Friend Shared ReadOnly Property Log() As Log
		Get
			If m_log Is Nothing Then
				m_log = New Log(Config.LogFile, Config.Version)
			End If
			Return m_log
		End Get
	End Property
End Class
