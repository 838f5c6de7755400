' Picks the font size at which the measured width of a text comes closest to a target width. It
' builds an evenly spaced list of candidate sizes from minSize to maxSize. It then binary-searches
' that list, measuring the text with a centered typographic format.
Namespace Zenvitor.Utils.Record
Public Class GraphicsHelper
    '''
    ''' Get the nearest font size.
    '''
    Public Shared Function GetNearestFontSize(ByVal grap As Graphics, ByVal fontFamily As FontFamily, ByVal expectWidth As Single, ByVal text As String, Optional ByVal precision As Single = 0.1F, Optional ByVal minSize As Single = 1, Optional ByVal maxSize As Single = 1000) As Single
        If grap Is Nothing Then Throw New ArgumentNullException("graphics")
        If fontFamily Is Nothing Then Throw New ArgumentNullException("fontFamily")
        If text Is Nothing Then Throw New ArgumentNullException("text")

        ' Negative minimums become 0, and a maximum at or below the minimum becomes minimum plus
        ' 1, so the candidate range is never empty.
        If minSize < 0 Then minSize = 0
        If maxSize <= minSize Then maxSize = minSize + 1

        ' Candidates are spaced at a tenth of precision; with the defaults (0.1, 1, 1000) the step
        ' is 0.01, giving roughly 99,900 sizes.
        Dim dSize As Single = precision / 10
        Dim count As Integer = CInt(Math.Ceiling((maxSize - minSize) / dSize))
        Dim l As New List(Of Single)
        For i As Integer = 0 To count
            l.Add(i * dSize + minSize)
        Next

        Dim arr() As Single = l.ToArray()

        Dim sf As New StringFormat(StringFormat.GenericTypographic)
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center
        sf.FormatFlags = StringFormatFlags.MeasureTrailingSpaces

        Dim low As Integer = arr.GetLowerBound(0)
        Dim up As Integer = arr.GetUpperBound(0)
        Dim mid As Integer = low

        ' The search assumes width grows with size. If no size comes within precision, it returns
        ' the last size it measured.
        While low <= up
            mid = CInt((low + up) / 2)
            Dim font As New Font(fontFamily, arr(mid))
            Dim size As SizeF = grap.MeasureString(text, font, PointF.Empty, sf)
            font.Dispose()

            If Math.Abs(size.Width - expectWidth) < precision Then
                Exit While
            ElseIf size.Width > expectWidth Then
                up = mid - 1
            ElseIf size.Width < expectWidth Then
                low = mid + 1
            End If
        End While
        sf.Dispose()

        Return arr(mid)
    End Function
End Class
End Namespace
