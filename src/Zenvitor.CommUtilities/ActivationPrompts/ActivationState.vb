Namespace ActivationPrompts
''' <summary>
''' The views of ActivationForm, by the Tag of their panel (and of the test buttons).
''' </summary>
Friend NotInheritable Class ActivationState
    Public Const Tips As String = "Tips"
    Public Const Check As String = ""
    Public Const Succeed As String = "Success"
    Public Const Failed As String = "Failed"
End Class
End Namespace
