Namespace Zenvitor.Utils.Record
''' <summary>
''' Encoding priority (0 fluency, 1 balance, 2 quality); 005's file list keeps the value, and reads
''' 0 as BestFulency, 1 as Able and any other as BestQuality.
''' </summary>
Public Enum enumPriority
    Performance = 0
    BestFulency = 0
    Balance = 1
    Able = 1
    Quality = 2
    BestQuality = 2
End Enum
End Namespace
