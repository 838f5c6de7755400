Namespace Zenvitor.Utils.Record
''' <summary>
''' Why the output file could not be made (Rec.onCreatFile); both namings share the values.
''' </summary>
Public Enum enumCreatFileError
    [Default] = 0
    eFileNoError = 0
    DoesNotExist = 1
    eFileNotFind = 1
    CreateFailed = 2
    eFileCanNotUse = 2
    WriteFailed = 3
    eFileSizeZero = 3
    ChangeCodeFailed = 4
    eFileByEncode = 4
    DeleteFailed = 5
    eFileByTootSlow = 5
    ChangeNameFailed = 6
    eFileCanNotTransCode = 6
End Enum
End Namespace
