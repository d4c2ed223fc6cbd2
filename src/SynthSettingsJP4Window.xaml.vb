''' <summary>
''' The XAML for this window holds only an empty grid.
''' </summary>
Public Class SynthSettingsJP4Window

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
    End Sub

End Class
