''' <summary>
''' Window that creates its designer controls, then exposes lblSpectrum as LabelSpectrum, which is
''' assigned only after InitializeComponent creates it.
''' </summary>
Friend Class PrivateWindow

    Public Property LabelSpectrum As Label

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()
        LabelSpectrum = lblSpectrum
        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

End Class
