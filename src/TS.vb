''' <summary>
''' Debug helpers: a bit test, a hex dump of MIDI traffic and timestamped output. The shared LastTx
''' and ResponseReceived fields let the first reply after a transmit show the elapsed milliseconds.
''' </summary>
Friend Class TS
    Private Shared LastTx As DateTime
    Private Shared ResponseReceived As Boolean

    Public Shared Function GetBit(ByVal InputByte As Byte, ByVal BitNumber As Byte) As Boolean
        GetBit = False
        ' BitNumber is masked to 0 to 7. For &H0A and bit 1, the shift gives 5, and 5 Mod 2 = 1
        ' returns True.
        If (InputByte >> (BitNumber And &H7)) Mod 2 = 1 Then GetBit = True

    End Function
    ''' <summary>
    ''' Reads buffer(0) first, so an empty buffer throws. A transmit stamps LastTx and clears the
    ''' flag. Only the next incoming line shows latency; later lines, and lines not starting with
    ''' F0, show none.
    ''' </summary>
    Public Shared Sub ShowHexBytes_Input(ByVal buffer() As Byte, Optional ByVal Incoming As Boolean = True)
        Dim LatencyMsg As String = ""
        Dim DispLine As String = BitConverter.ToString(buffer)
        DispLine = DispLine.Replace("-", " ")

        'bootloader doesn't always send back F0 00 20 17 as header
        If buffer(0) <> &HF0 Then ResponseReceived = True

        If Not Incoming Then
            LastTx = Now()
            TS.Out("Tx: " + DispLine, True)
            ResponseReceived = False
        Else
            Dim TimeDelta As TimeSpan = Now() - LastTx
            Dim TotalMS As Double = TimeDelta.TotalMilliseconds

            If Not ResponseReceived Then LatencyMsg = " (" + TotalMS.ToString("F2") + " ms)"
            ResponseReceived = True

            TS.Out("Rx: " + DispLine + LatencyMsg + vbCrLf, True)
        End If

    End Sub
    Public Shared Sub Out(ByVal Text As String, Optional NewLine As Boolean = True)
        ' With NewLine False, the plain Text is written without the timestamp.
        Dim LineText As String = Now.TimeOfDay.ToString + "  " + Text
        If NewLine = True Then
            Debug.WriteLine(LineText)
        Else
            Debug.Write(Text)
        End If
    End Sub

End Class
