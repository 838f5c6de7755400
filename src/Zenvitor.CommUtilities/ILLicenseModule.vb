''' <summary>
''' An empty class with no members, so it holds no state and defines no behavior of its own.
''' </summary>
Friend Class ILLicenseModule
End Class
