Namespace ldr
''' <summary>
''' Plain stand-in for the loader of the hidden resources that the private updater's forms call
''' at the end of InitializeComponent. It decodes nothing and leaves the designer's resources
''' as they are.
''' </summary>
Friend NotInheritable Class bb
    Public Shared Sub load_resources(form As Form)
    End Sub
End Class
End Namespace
