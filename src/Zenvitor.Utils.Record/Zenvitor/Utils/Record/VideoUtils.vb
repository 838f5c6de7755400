Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Zenvitor.Utils.Record
''' <summary>
''' Encoding, merging and reading of recorded files, handed on to the ffmpeg and ffprobe
''' programs found on the PATH.
''' </summary>
Public Class VideoUtils
    Friend Shared FFmpeg As String = "ffmpeg"
    Friend Shared FFprobe As String = "ffprobe"

    ''' <summary>
    ''' The ffmpeg encoder of each codec name that RecVideo.GetVideoCodecs lists.
    ''' </summary>
    Private Shared ReadOnly Encoders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"H264", "libx264 -pix_fmt yuv420p"}, {"MPEG4", "mpeg4"}, {"FLV1", "flv"}, {"WMV2", "wmv2"}, {"GIF", "gif"}}

    Private Shared Function Run(ByVal program As String, ByVal args As String, Optional ByVal input As Boolean = False) As Process
        Dim psi As New ProcessStartInfo(program, args) With {.UseShellExecute = False, .CreateNoWindow = True,
            .RedirectStandardInput = input, .RedirectStandardOutput = Not input}
        Return Process.Start(psi)
    End Function

    ''' <summary>
    ''' Encodes frames into a video file at a constant frame rate. Each frame is repeated until
    ''' the recorded time it stands for is filled, so the file lasts as long as the recording
    ''' (time spent paused is not counted by the caller's clock). The watermark of the options is
    ''' drawn on every frame.
    ''' </summary>
    Friend Class VideoWriter
        Private m_process As Process
        Private m_output As Stream
        Private m_frame As Bitmap
        Private m_buffer() As Byte
        Private m_fps As Single
        Private m_written As Long = 0
        Private m_options As Rec.Option

        Public Sub New(ByVal file As String, ByVal size As Size, ByVal options As Rec.Option)
            m_options = options
            m_fps = Math.Max(1, options.FrameRate)
            m_frame = New Bitmap(size.Width And Not 1, size.Height And Not 1, PixelFormat.Format32bppArgb)
            ReDim m_buffer(m_frame.Width * m_frame.Height * 4 - 1)
            Dim encoder As String = Nothing
            If Not Encoders.TryGetValue(options.VideoCodec, encoder) Then encoder = Encoders("H264")
            If encoder.StartsWith("libx264") Then
                encoder &= " -preset " & {"ultrafast", "veryfast", "medium"}(Math.Min(CInt(options.Priority), 2))
            End If
            If options.VideoBitrate > 0 Then encoder &= String.Format(" -b:v {0}k", options.VideoBitrate)
            m_process = Run(FFmpeg, String.Format(CultureInfo.InvariantCulture,
                "-y -loglevel error -f rawvideo -pix_fmt bgra -s {0}x{1} -r {2} -i - -c:v {3} ""{4}""",
                m_frame.Width, m_frame.Height, m_fps, encoder, file), True)
            m_output = m_process.StandardInput.BaseStream
        End Sub

        Public Sub WriteFrame(ByVal frame As Image, ByVal millisecond As Long)
            SyncLock Me
                If m_output Is Nothing Then Return
                Using g = Graphics.FromImage(m_frame)
                    g.DrawImage(frame, 0, 0, m_frame.Width, m_frame.Height)
                    DrawWatermarks(g, m_options)
                End Using
                Dim data = m_frame.LockBits(New Rectangle(Point.Empty, m_frame.Size), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                Marshal.Copy(data.Scan0, m_buffer, 0, m_buffer.Length)
                m_frame.UnlockBits(data)
                Fill(CLng(Math.Floor(millisecond * m_fps / 1000)) + 1)
            End SyncLock
        End Sub

        Private Sub Fill(ByVal frames As Long)
            Try
                While m_written < frames
                    m_output.Write(m_buffer, 0, m_buffer.Length)
                    m_written += 1
                End While
            Catch ex As IOException
                Logger.Log.e(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Fills the file up to millisecond and waits for ffmpeg to finish it; True when it did.
        ''' </summary>
        Public Function Close(ByVal millisecond As Long) As Boolean
            SyncLock Me
                If m_output Is Nothing Then Return False
                Fill(Math.Max(1, CLng(Math.Round(millisecond * m_fps / 1000))))
                m_output.Close()
                m_output = Nothing
            End SyncLock
            m_process.WaitForExit()
            m_frame.Dispose()
            Return m_process.ExitCode = 0
        End Function
    End Class

    ''' <summary>
    ''' Draws the watermark image and text of the options and the capture's watermark
    ''' (Rec.SetCaptureWatermark), as every frame and screenshot carries them.
    ''' </summary>
    Friend Shared Sub DrawWatermarks(ByVal g As Graphics, ByVal options As Rec.Option)
        If options.WatermarkImage IsNot Nothing Then
            g.DrawImage(options.WatermarkImage, If(options.WatermarkImageBounds.IsEmpty, New Rectangle(Point.Empty, options.WatermarkImage.Size), options.WatermarkImageBounds))
        End If
        If Not String.IsNullOrEmpty(options.WatermarkText) Then
            Using brush As New SolidBrush(options.WatermarkTextColor)
                g.DrawString(options.WatermarkText, If(options.WatermarkTextFont, SystemFonts.DefaultFont), brush, options.WatermarkTextPosition)
            End Using
        End If
        Dim capture = Rec.CaptureWatermark
        If capture IsNot Nothing Then g.DrawImage(capture, New Rectangle(Rec.CaptureWatermarkLocation, capture.Size))
    End Sub

    ''' <summary>
    ''' Merges a recorded video and sound into the session's OutputFile.
    ''' </summary>
    Public Class VideoProcesser
        Event onProcessing(ByVal sessionID As String, ByVal percent As Integer, ByVal videoFile As String, ByVal audioFile As String, ByVal outputFile As String)
        Public ReadOnly Property SessionID As String
        Private m_options As Rec.Option

        Public Sub New(ByVal sessionID As String, ByVal options As Rec.Option)
            Me.SessionID = sessionID
            m_options = options
        End Sub

        ''' <summary>
        ''' Without a sound file the video becomes the output as it is; the sound is encoded at
        ''' AudioBitrate (bits per second). The temporary files are deleted once the output is written.
        ''' </summary>
        Public Sub Start(ByVal videoFile As String, ByVal audioFile As String)
            RaiseEvent onProcessing(SessionID, 0, videoFile, audioFile, m_options.OutputFile)
            If String.IsNullOrEmpty(audioFile) OrElse Not File.Exists(audioFile) Then
                File.Copy(videoFile, m_options.OutputFile, True)
            Else
                Dim p = Run(FFmpeg, String.Format("-y -loglevel error -i ""{0}"" -i ""{1}"" -c:v copy -b:a {3}k -shortest ""{2}""", videoFile, audioFile, m_options.OutputFile, m_options.AudioBitrate \ 1000))
                p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 Then Logger.Log.w("Merge failed: " & m_options.OutputFile)
            End If
            For Each f In {videoFile, audioFile}
                If Not String.IsNullOrEmpty(f) AndAlso File.Exists(f) Then File.Delete(f)
            Next
            RaiseEvent onProcessing(SessionID, 100, videoFile, audioFile, m_options.OutputFile)
        End Sub
    End Class

    ''' <summary>
    ''' Reads a media file's length (ffprobe) and size.
    ''' </summary>
    Public Class VideoInfo
        Private m_file As String

        Public Sub New(ByVal file As String)
            m_file = file
        End Sub

        ''' <summary>
        ''' recordedMilliseconds is the length the recorder measured; it stands where the file's
        ''' own length cannot be read.
        ''' </summary>
        Public Function GetMediaInfo(ByVal recordedMilliseconds As Long) As MediaInfo
            Dim mi As New MediaInfo With {.FileName = m_file, .Duration = recordedMilliseconds \ 1000}
            If Not File.Exists(m_file) Then Return mi
            mi.SizeBytes = New FileInfo(m_file).Length
            Try
                Dim p = Run(FFprobe, String.Format("-v error -show_entries format=duration -of default=nw=1:nk=1 ""{0}""", m_file))
                Dim seconds As Double
                If Double.TryParse(p.StandardOutput.ReadToEnd().Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, seconds) Then
                    mi.Duration = CLng(Math.Round(seconds))
                End If
                p.WaitForExit()
            Catch ex As Exception
                Logger.Log.e(ex)
            End Try
            Return mi
        End Function
    End Class
End Class
End Namespace
