' Holds one order line's fields as strings and exports them as a dictionary with snake_case keys.
Namespace Zenvitor.CommUtilities
Public Class OrderInfo
    Public Property OrderId As String = ""
    Public Property ProductID As String = ""
    Public Property ProductName As String = ""
    ''' <summary>
    ''' Numeric defaults are stored as text, so Price starts as "0" and Quantity as "1".
    ''' </summary>
    Public Property Price As String = IntToString(0)
    Public Property Quantity As String = IntToString(1)

    ''' <summary>
    ''' Price is left out of the dictionary.
    ''' </summary>
    Public Function ToDict() As Dictionary(Of Object, Object)
        Return New Dictionary(Of Object, Object) From {
            {"order_id", OrderId},
            {"product_id", ProductID},
            {"product_name", ProductName},
            {"quantity", Quantity}}
    End Function

    Friend Shared Function IntToString(a As Integer) As String
        Return CStr(a)
    End Function
End Class

End Namespace
