Public Class iTunesTests
    <Fact>
    Public Sub LibraryInformationFollowsTheFilesAdded()
        Dim wav As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".wav")
        Using w As New BinaryWriter(File.Create(wav))
            w.Write("RIFF".ToCharArray()) : w.Write(36 + 48000) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(16000) : w.Write(CShort(2)) : w.Write(CShort(16))
            w.Write("data".ToCharArray()) : w.Write(48000) : w.Write(New Byte(47999) {})
        End Using
        Dim text As String = Path.ChangeExtension(wav, ".txt")
        File.WriteAllText(text, "no sound")

        Assert.True(iTunes.IsAvailable())
        Dim before As iTunesInfo = iTunes.GetInfo()
        Assert.False(String.IsNullOrEmpty(before.Version))
        Assert.Equal(0, before.TrackCount)

        Assert.True(iTunes.AddFile(wav))
        Assert.False(iTunes.AddFile(text))
        Dim after As iTunesInfo = iTunes.GetInfo()
        Assert.Equal(1, after.TrackCount)
        Assert.Equal("0:03", after.TrackDuration)

        ' After Quit the application is started again on the next use.
        iTunes.Quick()
        Assert.True(iTunes.IsAvailable())
        Assert.Equal(1, iTunes.GetInfo().TrackCount)
    End Sub
End Class
