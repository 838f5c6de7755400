Namespace Models
    ''' <summary>
    ''' Declared without an access modifier, so the class is Friend and visible only within its own
    ''' assembly; every member is an auto-property with no checks.
    ''' </summary>
    Class UserProfile
        Public Property Data As Object
        Public Property Context As Object
        Public Property State As Object
        Friend Property Owner As Object
        Friend Property Tag As Object
        Public Property Name As String
        Public Property Path As String
        Public Property Email As String
        Public Property Password As String
        Public Property Token As String
        ''' <summary>
        ''' Has no initializer, so Headers stays Nothing until a caller assigns a dictionary, and
        ''' adding entries before that fails.
        ''' </summary>
        Public Property Headers As Dictionary(Of Object, Object)
        Public Property Language As String
        Public Property Region As String
        Public Property Endpoint As String
        Public Property Description As String
    End Class
End Namespace
