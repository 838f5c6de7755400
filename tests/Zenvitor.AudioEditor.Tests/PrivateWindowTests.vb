Public Class PrivateWindowTests
    <Fact>
    Public Sub ComponentWindowStartsAndTheLoggerWrites()
        Using window As New PrivateWindow()
            window.Show()
            window.Hide()
        End Using
        Dim mark As String = Guid.NewGuid().ToString()
        Logger.Log.i(mark)
        Dim text As String = File.ReadAllText(Config.LogFile)
        Assert.Contains(mark, text)
    End Sub
End Class
