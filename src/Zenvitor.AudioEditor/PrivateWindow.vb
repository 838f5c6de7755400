Friend Class PrivateWindow
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        LabelSpectrum = lblSpectrum
    End Sub

    ''' <summary>
    ''' Assigned the designer's spectrum label in the constructor; starts non-null.
    ''' </summary>
    Public Property LabelSpectrum As Label

End Class
