Namespace Zenvitor.Utils.Record
''' <summary>
''' Encoding priority: the value is the record mode (0 fluency, 1 balance, 2 quality).
''' </summary>
Public Enum enumPriority
    Performance = 0
    BestFulency = 0
    Balance = 1
    Quality = 2
    BestQuality = 2
    Able = 2
End Enum
End Namespace
