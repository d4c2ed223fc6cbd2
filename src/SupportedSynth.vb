''' <summary>
''' Tracks the connected model number and routes UI rebuilding and MIDI traffic to per-model
''' objects. ChangeModel stores the number and calls UpdateUI, which wipes the window and builds it
''' for that model, including the keyboard range. IncomingSysex dispatches on byte 4. For CPU
''' messages, a model announcement calls ChangeModel and update responses go to FirmwareUpdate's
''' shared fields; other values go to the model handlers. CC, pitch and outgoing calls go only to
''' the JP4 object.
''' </summary>
Public Class SupportedSynth
    Inherits ModelCommon
    ''' <summary>
    ''' Model 0 is no device, 1 the bootloader and 17 the OB-Xa; the JP4 number comes from
    ''' SynthDef.Models.
    ''' </summary>
    Public Model As Byte = 0
    Public MidiChannel As Byte = 0
    Public KeyboardLowestKey = 0
    Public KeyboardHighestKey = 0

    ''' <summary>
    ''' The model objects are created once per instance, so their state persists when the model
    ''' changes.
    ''' </summary>
    Dim Bootloader As New Model_Bootloader
    Dim SynthJP4 As New Model_JP4
    Dim SynthOBXa As New Model_OBXa

    Public Sub UpdateUI()
        ' Wiping first keeps the previous model's controls, labels and keys from surviving the
        ' rebuild.
        WipeControls()
        WipeGeneralInformation()
        wdwMain.cnvKeyboard.Children.Clear()

        Select Case Model
            Case 0  'No device
                UpdateGeneralInformationNoDevice()

            Case 1  'Bootloader
                With Bootloader
                    .UpdateGeneralInformation()

                    'Keyboard
                    KeyboardLowestKey = 0
                    KeyboardHighestKey = 0

                End With

                ' The parameter fetch timer starts for the bootloader, JP4 and OB-Xa, but not for
                ' no device or an unknown model.
                timerMidiParamFetch.Start()

            Case SynthDef.Models.JP4
                With SynthJP4
                    .UpdateGeneralInformation()

                    .GenerateControls()

                    'Keyboard
                    KeyboardLowestKey = .KeyboardLowestKey
                    KeyboardHighestKey = .KeyboardHighestKey

                End With
                timerMidiParamFetch.Start()
            Case 17 'OB-Xa
                With SynthOBXa
                    .UpdateGeneralInformation()

                    .GenerateControls()

                    'Keyboard
                    KeyboardLowestKey = .KeyboardLowestKey
                    KeyboardHighestKey = .KeyboardHighestKey

                End With
                ' Only the OB-Xa branch stops the main window's ID timer.
                wdwMain.timerMidiID.Stop()
                timerMidiParamFetch.Start()

            Case Else
                UpdateGeneralInformationUnknown()

        End Select

    End Sub
    Public Sub ChangeModel(ByVal newModel As Byte)
        Model = newModel
        UpdateUI()
    End Sub

    Public Sub ResizeKB_old(ByVal MaxSizeX As Integer, ByVal MaxSizeY As Integer)
        ' Assigning to Long rounds the product to the nearest whole number. For 36 to 96, 60 × 0.6
        ' gives 36 keys. With MaxSizeX 1080, each key gets 1080 / 108 = 10. With MaxSizeY 300, it
        ' gets 300 / 15 = 20. The smaller value, 10, is used. A zero range, as for the bootloader,
        ' exits early.
        Dim keys As Long = (KeyboardHighestKey - KeyboardLowestKey) * 0.6
        If keys = 0 Then Exit Sub
        Dim MaxSizeX_perKey As Integer = CInt(Fix(MaxSizeX / (keys * 3)))
        Dim MaxSizeY_perKey As Integer = CInt(Fix(MaxSizeY / (15)))
        If MaxSizeX_perKey < MaxSizeY_perKey Then
            ResizeKBtoNewSize(MaxSizeX_perKey)
        Else
            ResizeKBtoNewSize(MaxSizeY_perKey)
        End If
    End Sub


    Public Sub OpenSettingsWindow()
        Select Case Model
            Case SynthDef.Models.JP4
                ' For JP4, a new dialog is made on each call and shown modally, owned by the main
                ' window.
                SynthJP4.wdwSettingsWindow = New JP4_SettingsWindow
                SynthJP4.wdwSettingsWindow.Owner = wdwMain
                SynthJP4.wdwSettingsWindow.ShowDialog()

            Case 17 'OB-Xa
        End Select

    End Sub

    '### MIDI Input and Output ###
    Public Sub IncomingCC(ByVal Param As Byte, ByVal Value As Byte)
        ' Only the JP4 model receives incoming CC; for any other model value nothing is forwarded.
        Select Case Model
            Case SynthDef.Models.JP4
                SynthJP4.IncomingCC(Param, Value)
            Case 17 'OB-Xa

            Case Else
        End Select
    End Sub
    Public Sub IncomingPitch(ByVal Value As Integer)
        Select Case Model
            Case SynthDef.Models.JP4
                SynthJP4.IncomingPitch(Value)
            Case 17 'OB-Xa

            Case Else
        End Select
    End Sub

    Public Sub OutgoingCC(ByVal ControlName As String, ByVal Value As Integer)
        Select Case Model
            Case SynthDef.Models.JP4
                SynthJP4.OutgoingCC(ControlName, Value)
            Case 17 'OB-Xa

            Case Else
        End Select
    End Sub

    Public Sub IncomingSysex(ByVal SysexData() As Byte)
        ' Byte 4 selects the target: 0 or 1 for a CPU, otherwise a model number. Nothing checks
        ' the length before bytes 5 and 6 are read. Example: byte 4 = 0, byte 5 = 17, byte 6 = 5
        ' while Model is 1 calls ChangeModel(5), and UpdateUI shows the unknown-device
        ' information.
        Select Case SysexData(4)
            Case 0  'CPU 1
                Select Case SysexData(5)
                    Case 3  'Firmware Update
                        IncomingUpdateResult(SysexData)
                    Case 17  'Model
                        If Model <> SysexData(6) Then ChangeModel(SysexData(6))
                    Case 19 'Version
                        Debug.Print("SysexIn CPU1 Info")
                        ' Version data is only used when the message is exactly 15 bytes long.
                        If SysexData.Length = 15 Then RcvVersionCPU1(SysexData)
                    Case Else
                        Debug.Print("SysexIn unknown")
                        TS.ShowHexBytes_Input(SysexData)
                End Select
            Case 1  'CPU 2
                Select Case SysexData(5)
                    Case 3  'Firmware Update
                        IncomingUpdateResult(SysexData)
                    Case 17  'Model
                        If Model <> SysexData(6) Then ChangeModel(SysexData(6))
                    Case 19 'Version
                        Debug.Print("SysexIn CPU2 Info")
                        If SysexData.Length = 15 Then RcvVersionCPU2(SysexData)
                    Case Else
                        Debug.Print("SysexIn unknown")
                        TS.ShowHexBytes_Input(SysexData)
                End Select

            ' Compared against byte 4, so a message whose byte 4 equals the JP4 model number goes
            ' to the JP4 handler.
            Case SynthDef.Models.JP4
                SynthJP4.IncomingSysex(SysexData)
            Case 17 'OB-Xa
                Debug.Print("SysexIn OBXa")
                SynthOBXa.IncomingSysex(SysexData)
            Case Else  'not recognized, print bytes
                Debug.Print("SysexIn unknown")
                TS.ShowHexBytes_Input(SysexData)
        End Select
    End Sub

    Public Sub IncomingUpdateResult(ByVal SysexData() As Byte)
        ' Stores the array reference and raises the flag. The fields are shared, so each later
        ' response replaces the previous one.
        FirmwareUpdate.ResponseContent = SysexData
        FirmwareUpdate.ResponseReceived = True
    End Sub

End Class
