' Post-processes a finished recording on a separate thread. When the recording is not audio-only
' and its temporary video file differs from the output file, a VideoProcesser is started on the
' temporary video and audio files, and its progress is re-raised as onProcessing. Media info for
' the output file is then read and logged, and onCompleted is raised with it.
Imports Zenvitor.Utils.Record
Imports System.Threading

Namespace Zenvitor.Utils.Record
Public Class VideoProcessHelper
    Event onProcessing(ByVal sessionID As String, ByVal percent As Integer, ByVal videoFile As String, ByVal audioFile As String, ByVal outputFile As String)
    Event onCompleted(ByVal sessionID As String, ByVal mi As MediaInfo)

    Private m_sessionID As String = ""
    Private m_options As Rec.Option = Nothing
    Private m_tempVideoFile As String = ""
    Private m_tempAudioFile As String = ""
    Private m_lastAudioRecordingDuration As Long = 0

    Public Sub New(ByVal sessionID As String, ByRef options As Rec.Option, ByVal tempVideoFile As String, ByVal tempAudioFile As String, ByVal lastAudioRecordingDuration As Long)
        m_sessionID = sessionID
        m_options = options

        m_tempVideoFile = tempVideoFile
        m_tempAudioFile = tempAudioFile

        m_lastAudioRecordingDuration = lastAudioRecordingDuration
    End Sub

    ''' <summary>
    ''' Returns right away; both events are raised on the new thread, so UI handlers must marshal
    ''' back themselves.
    ''' </summary>
    Sub Process()
        Dim processFileThread As New Threading.Thread(AddressOf ProcessRecordedFile)
        processFileThread.Start()
    End Sub

    Private Sub ProcessRecordedFile()
        Dim p As New VideoUtils.VideoProcesser(m_sessionID, m_options)

        Dim v As New VideoUtils.VideoInfo(m_options.OutputFile)

        Dim vPro As Boolean = False
        ' Audio-only recordings, and videos already written to the output path, skip processing
        ' and go straight to reading media info.
        If m_options.RecordType <> enumRecType.Audio AndAlso m_options.OutputFile <> m_tempVideoFile Then
            vPro = True
        End If

        If vPro Then
            AddHandler p.onProcessing, Sub(identify As String, percent As Integer, videoFile As String, audioFile As String, outputFile As String)
                                           RaiseEvent onProcessing(identify, percent, videoFile, audioFile, outputFile)
                                       End Sub
            p.Start(m_tempVideoFile, m_tempAudioFile)
        End If

        ' Runs after the optional processing step.
        Dim mi As MediaInfo = v.GetMediaInfo(m_lastAudioRecordingDuration)
        Logger.Log.i(mi.ToString())


        RaiseEvent onCompleted(p.SessionID, mi)

        Logger.Log.i("############## Record session complete -> " & p.SessionID)
    End Sub
End Class
End Namespace
