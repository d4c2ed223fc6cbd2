''' <summary>
''' The settings window has no code beyond loading its XAML layout.
''' </summary>
Public Class SynthSettingsWindow
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

End Class
