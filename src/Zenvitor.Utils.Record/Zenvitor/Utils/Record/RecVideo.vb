Namespace Zenvitor.Utils.Record
''' <summary>
''' The video choices: formats with their codecs (see VideoUtils), rates and preset sizes.
''' </summary>
Public Class RecVideo
    Private Shared ReadOnly Codecs As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"MP4", {"H264", "MPEG4"}}, {"MKV", {"H264", "MPEG4"}}, {"MOV", {"H264", "MPEG4"}}, {"AVI", {"MPEG4", "H264"}},
        {"FLV", {"FLV1", "H264"}}, {"WMV", {"WMV2"}}, {"GIF", {"GIF"}}}

    Public Class DefaultOption
        Public Property VideoCodec As String = "H264"
        Public Property Bitrate As Integer = 2000
        Public Property FrameRate As Single = 24
    End Class

    Public Shared ReadOnly Property DefaultOptions As New DefaultOption()
    Public Shared ReadOnly Property OutputFormats As String() = Codecs.Keys.ToArray()
    Public Shared ReadOnly Property VideoCodecs As String() = Codecs.Values.SelectMany(Function(c) c).Distinct().ToArray()
    Public Shared ReadOnly Property Bitrates As Integer() = {500, 1000, 2000, 4000, 8000}
    Public Shared ReadOnly Property FrameRates As Single() = {5, 10, 15, 20, 24, 25, 30, 60}
    Public Shared ReadOnly Property VideoPresetRegions As String() = {"1920x1080", "1280x720", "854x480", "640x480", "640x360"}

    ''' <summary>
    ''' The codecs of a format ("MP4", in any case); none for an unknown one.
    ''' </summary>
    Public Shared Function GetVideoCodecs(ByVal format As String) As String()
        Dim list As String() = Nothing
        Return If(format IsNot Nothing AndAlso Codecs.TryGetValue(format, list), list, New String() {})
    End Function
End Class
End Namespace
