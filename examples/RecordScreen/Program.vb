Imports System.Threading
Imports Zenvitor.Utils.Record

''' <summary>
''' Records the screen for three seconds, as the program's recorder does, and prints the
''' MediaInfo of the file. Usage: RecordScreen.exe output.mp4 [left top width height]
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim done As New ManualResetEvent(False)
        AddHandler Rec.onCompleted, Sub(id, mi)
                                        Console.WriteLine("Recorded {0}: {1} s, {2} bytes", mi.FileName, mi.Duration, mi.SizeBytes)
                                        done.Set()
                                    End Sub
        Rec.Options.OutputFile = If(args.Length > 0, args(0), "record.mp4")
        If args.Length >= 5 Then
            Rec.Options.RecordType = enumRecType.Region
            Rec.Options.RecordRect = New Drawing.Rectangle(CInt(args(1)), CInt(args(2)), CInt(args(3)), CInt(args(4)))
        Else
            Rec.Options.RecordType = enumRecType.FullScreen
        End If
        Rec.Options.StopType = enumRecStopType.Duration
        Rec.Options.StopForDuration = 3000

        Dim code = Rec.Start()
        If code <> enumErrorCode.NoError Then
            Console.WriteLine("Cannot record: " & code.ToString())
            Return 1
        End If
        done.WaitOne(60000)
        Return 0
    End Function
End Module
