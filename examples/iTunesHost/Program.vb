''' <summary>
''' Does a host's part for Zenvitor.iTunes: reads the iTunes library information, adds the files
''' given to the library and reads it again. Usage: iTunesHost.exe [file ...]
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        If Not iTunes.IsAvailable() Then
            Console.WriteLine("iTunes is not available.")
            Return 1
        End If
        Console.WriteLine(iTunes.GetInfo())
        For Each file As String In args
            Console.WriteLine("{0}: {1}", file, If(iTunes.AddFile(file), "added", "not added"))
        Next
        Console.WriteLine(iTunes.GetInfo())
        Return 0
    End Function
End Module
