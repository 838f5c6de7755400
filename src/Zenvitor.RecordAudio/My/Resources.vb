Namespace My.Resources
''' <summary>
''' The recording cues. The sound file is not in the checkout: the start cue is a blank
''' placeholder, a tenth of a second of silence (8 kHz, 16-bit mono WAV).
''' </summary>
<HideModuleName>
Friend Module Resources
    Friend ReadOnly Property sound_record_start As IO.Stream
        Get
            Dim data As New IO.MemoryStream()
            Using w As New IO.BinaryWriter(data, Text.Encoding.ASCII, True)
                w.Write("RIFF".ToCharArray()) : w.Write(36 + 1600) : w.Write("WAVEfmt ".ToCharArray())
                w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(16000) : w.Write(CShort(2)) : w.Write(CShort(16))
                w.Write("data".ToCharArray()) : w.Write(1600) : w.Write(New Byte(1599) {})
            End Using
            data.Position = 0
            Return data
        End Get
    End Property
End Module
End Namespace
