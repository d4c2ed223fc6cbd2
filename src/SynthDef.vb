''' <summary>
''' Model codes that the instrument reports in its 00 11 reply.
''' </summary>
Public Class SynthDef
    Public Enum Models
        JP4 = 16
    End Enum
End Class
