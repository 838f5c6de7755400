Imports System.IO
Imports System.Threading
Imports Zenvitor.CommUtilities.Native.Passport
Imports Zenvitor.Utils.Record

''' <summary>
''' Records the screen for three seconds, as the program's recorder does, with the program's
''' trial limit, and prints the MediaInfo of the file. Usage:
''' RecordScreen.exe output.mp4 [left top width height | mouse width height]
''' </summary>
Module Program
    ''' <summary>
    ''' The trial length of the program's own edition (RegisterMgr.TrialRecMinutes).
    ''' </summary>
    Const TrialRecMinutes As Integer = 1

    Function Main(ByVal args As String()) As Integer
        Dim done As New ManualResetEvent(False)
        AddHandler Rec.onCompleted, Sub(id, mi)
                                        Console.WriteLine("Recorded {0}: {1} s, {2} bytes", mi.FileName, mi.Duration, mi.SizeBytes)
                                        done.Set()
                                    End Sub
        Rec.Options.OutputFile = If(args.Length > 0, args(0), "record.mp4")
        If args.Length >= 4 AndAlso args(1) = "mouse" Then
            Rec.Options.RecordType = enumRecType.MouseArea
            Rec.Options.RecordRect = New Drawing.Rectangle(0, 0, CInt(args(2)), CInt(args(3)))
        ElseIf args.Length >= 5 Then
            Rec.Options.RecordType = enumRecType.Region
            Rec.Options.RecordRect = New Drawing.Rectangle(CInt(args(1)), CInt(args(2)), CInt(args(3)), CInt(args(4)))
        Else
            Rec.Options.RecordType = enumRecType.FullScreen
        End If
        Rec.Options.StopType = enumRecStopType.Duration
        Rec.Options.StopForDuration = 3000
        SetTrialVersionLimit()

        Dim code = Rec.Start()
        If code <> enumErrorCode.NoError Then
            Console.WriteLine("Cannot record: " & code.ToString())
            Return 1
        End If
        done.WaitOne(60000)
        Return 0
    End Function

    ''' <summary>
    ''' As the program's RecordManager.SetTrialVersionLimit: unless the account is activated (the
    ''' Passport the program's RegisterMgr asks), the recording carries the trial logo and stops
    ''' after the trial minutes at the latest.
    ''' </summary>
    Sub SetTrialVersionLimit()
        If Passport.Instance.IsActive Then Return
        Rec.Options.WatermarkImage = Drawing.Image.FromFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logoPrint.png"))
        Dim trialDuration = TrialRecMinutes * 60 * 1000L
        If Rec.Options.StopType <> enumRecStopType.Duration OrElse Rec.Options.StopForDuration > trialDuration Then
            Rec.Options.StopType = enumRecStopType.Duration
            Rec.Options.StopForDuration = trialDuration
        End If
        Console.WriteLine("Not activated: trial logo, at most {0} min", TrialRecMinutes)
    End Sub
End Module
