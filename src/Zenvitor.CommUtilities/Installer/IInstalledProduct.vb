Namespace Interfaces
''' <summary>
''' A product found installed on this machine.
''' </summary>
Friend Interface IInstalledProduct
    ReadOnly Property guid As String
    ReadOnly Property version As String
    ReadOnly Property exec_name As String
    ReadOnly Property install_time As String
    ReadOnly Property full_name As String
    Property name As String
End Interface
End Namespace
