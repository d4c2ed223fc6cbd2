Imports Xunit

Public Class TSTests

    ''' <summary>
    ''' Model_JP4.IncomingGateDump lights lamp Voice when TS.GetBit(gate byte, Voice - 1) is True.
    ''' </summary>
    <Fact>
    Public Sub GateBitsLightTheirVoicesWithTheBitNumberMasked()
        Dim lit As New List(Of Integer)
        For Voice As Integer = 1 To 4
            If TS.GetBit(&H5, Voice - 1) Then lit.Add(Voice)
        Next
        Assert.Equal({1, 3}, lit)

        ' The bit number is masked to 0 to 7, so bit 9 reads bit 1.
        Assert.True(TS.GetBit(&H2, 9))
        Assert.False(TS.GetBit(&H1, 9))
    End Sub

End Class
