' Derives the recording tool's log and settings file paths from the base class's per-user log and
' data directories, and holds the version stamp that Logger passes to its Log.
Imports Zenvitor.CommUtilities

Public Class Config
	Inherits Zenvitor.CommUtilities.Config

	Public Const Version As String = "20161104"
	''' <summary>
	''' The log file.
	''' </summary>
	Public Shared ReadOnly Property LogFile() As String
		Get
			Return IO.Path.Combine(UserAppLogDir, "Zenvitor.RecordAudio.log")
		End Get
	End Property

	Friend Shared ReadOnly Property recAudioLog() As String
		Get
			' A separate file name from LogFile in the same directory, kept apart from the main
			' log.
			Return IO.Path.Combine(UserAppLogDir, "Zenvitor.RecordAudio.Rec.log")
		End Get
	End Property

	''' <summary>
	''' The config file.
	''' </summary>
	Public Shared ReadOnly Property ConfigFile() As String
		Get
			Return IO.Path.Combine(UserAppDataDir, "Zenvitor.RecordAudio.ini")
		End Get
	End Property
End Class
