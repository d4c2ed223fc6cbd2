' Adapts the shared model UI to one device: it builds a panel of sliders and button groups, fills
' the general-information area, and translates between those controls and MIDI. A change in the UI
' enters OutgoingCC, which maps the control name to a parameter index. That index is offset by
' MidiCcBaseVal (71) and sent as a control change, or, for the bender, the value goes out as pitch
' bend. Messages from the device take the reverse path through IncomingCC, IncomingPitch and
' IncomingSysex, which update the same controls by name; a synth-engine dump is replayed through
' IncomingCC for all 25 parameter indices. Both directions use the same name strings and value
' encodings, so a change to one mapping needs the matching change in the other.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class Model_JP4
    Inherits ModelCommon

    ''' <summary>
    ''' Stays Nothing until it is assigned; IncomingSysex forwards channel-change messages to it
    ''' only when it is set.
    ''' </summary>
    Public wdwSettingsWindow As JP4_SettingsWindow

    REM ==============================================================================================
    REM Keyboard Structure
    REM ==============================================================================================
    Public KeyboardLowestKey As Integer = 36    'C,
    ''' <summary>
    ''' Together with KeyboardLowestKey these are MIDI note numbers handed to BuildKB, giving 49
    ''' keys from 36 to 84 inclusive.
    ''' </summary>
    Public KeyboardHighestKey As Integer = 84   'C
    REM ==============================================================================================

    Public ModelID As Integer = SynthDef.Models.JP4

    ' Base value of all MIDI CC
    Public MidiCcBaseVal As Integer = 71

    ' Update (general) information display
    Public Sub UpdateGeneralInformation()
        ' This pack URI only resolves if the image is built as a resource in the VelriTo
        ' assembly.
        wdwMain.gridGeneralInfo.Background = New ImageBrush(New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/VelriTo;component/images/JP4-Header.jpg", UriKind.Absolute)))

        wdwMain.lblGeneralModel.Content = "Roland Jupiter-4"

        ' Caption for the second processor row, while lblCPU1 gets the caption for the first.
        wdwMain.lblCPU2.Content = "Synth-Engine CPU"
        wdwMain.lblCPU1.Content = "Key-Assigner CPU"

        ' Show labels
        wdwMain.lblGeneralHW2.Visibility = Visibility.Visible
        ' This sub only makes the second-column labels visible and never hides them.
        wdwMain.lblGeneralSN2.Visibility = Visibility.Visible
        wdwMain.lblGeneralBL2.Visibility = Visibility.Visible
        wdwMain.lblGeneralFW2.Visibility = Visibility.Visible

        wdwMain.lblCPU2_1.Visibility = Visibility.Visible
        wdwMain.lblCPU2_2.Visibility = Visibility.Visible
        wdwMain.lblCPU2_3.Visibility = Visibility.Visible
        wdwMain.lblCPU2_4.Visibility = Visibility.Visible
    End Sub


    ''' <summary>
    ''' Turns one UI control event into a single outgoing MIDI message. A slider passes its own
    ''' Value through unchanged as the controller value. A button instead sends a fixed value for
    ''' its position in its group: 0, 32, 64 and 96 for four-way groups, and 0/64 or 32/64 for
    ''' two-way groups. IncomingCC decodes these by range. Example: Button0_1 sends controller 71 +
    ''' 20 = 91 with value 64.
    ''' </summary>
    Public Sub OutgoingCC(ControlName As String, Value As Integer)
        ' Pitch Bend
        Dim PitchBend As Boolean = False

        ' Parameter ID
        Dim ParamID As Byte = 0

        ' New value
        Dim NewVal As Byte = 0

        ' ParamID is the parameter index shared with IncomingCC, and this table must stay the
        ' inverse of the one there, e.g. Slider1 to index 5 to controller 76 and back.
        Select Case ControlName
            Case "Slider1"
                ParamID = 5
                NewVal = Value

            Case "Slider4"
                ParamID = 15
                NewVal = Value

            Case "Slider9"
                ParamID = 4
                NewVal = Value

            Case "Slider10"
                ParamID = 1
                NewVal = Value

            Case "Slider11"
                ParamID = 0
                NewVal = Value

            Case "Slider13"
                ParamID = 14
                NewVal = Value

            Case "Slider14"
                ParamID = 7
                NewVal = Value

            Case "Slider16"
                ParamID = 13
                NewVal = Value

            Case "Slider17"
                ParamID = 12
                NewVal = Value

            Case "Slider18"
                ParamID = 3
                NewVal = Value

            Case "Slider19"
                ParamID = 11
                NewVal = Value

            Case "Slider20"
                ParamID = 10
                NewVal = Value

            Case "Slider21"
                ParamID = 9
                NewVal = Value

            Case "Slider22"
                ParamID = 2
                NewVal = Value

            Case "Slider23"
                ParamID = 8
                NewVal = Value

            Case "Slider24"
                ParamID = 6
                NewVal = Value

            ' ---------------------------------

            Case "Button0_0"
                ' Four-way groups put each choice in its own quarter of 0 to 127; IncomingCC maps
                ' 96 to 127 back to Button0_0, 64 to 95 to Button0_1, and so on.
                ParamID = 20
                NewVal = 96

            Case "Button0_1"
                ParamID = 20
                NewVal = 64

            Case "Button0_2"
                ParamID = 20
                NewVal = 32

            Case "Button0_3"
                ParamID = 20
                NewVal = 0

            ' ---------------------------------

            Case "Button2_0"
                ' This group starts at 32 rather than 0; on the incoming side 0 to 31 and 96 to
                ' 127 both select Button2_2.
                ParamID = 24
                NewVal = 32

            Case "Button2_1"
                ParamID = 24
                NewVal = 64

            Case "Button2_2"
                ParamID = 24
                NewVal = 96


            ' ---------------------------------

            Case "Button3_0"
                ' The first button sends 64 and the second 0, so IncomingCC's 0 to 63 branch
                ' selects Button3_1 to match.
                ParamID = 19
                NewVal = 64

            Case "Button3_1"
                ParamID = 19
                NewVal = 0

            ' ---------------------------------

            Case "Button5_0"
                ParamID = 16
                NewVal = 0

            Case "Button5_1"
                ParamID = 16
                NewVal = 64

            ' ---------------------------------

            Case "Button6_0"
                ParamID = 22
                NewVal = 96

            Case "Button6_1"
                ParamID = 22
                NewVal = 64

            Case "Button6_2"
                ParamID = 22
                NewVal = 32

            Case "Button6_3"
                ParamID = 22
                NewVal = 0

            ' ---------------------------------

            Case "Button7_0"
                ' Values here do not follow button order: _0 sends 0, _3 sends 32, _2 sends 64 and
                ' _1 sends 96, the same pairing that IncomingCC's case 23 decodes.
                ParamID = 23
                NewVal = 0

            Case "Button7_1"
                ParamID = 23
                NewVal = 96

            Case "Button7_2"
                ParamID = 23
                NewVal = 64

            Case "Button7_3"
                ParamID = 23
                NewVal = 32

            ' ---------------------------------

            Case "Button8_0"
                ' Both values fall on either side of the 64 split that IncomingCC uses for index
                ' 21, so 32 reads back as Button8_0.
                ParamID = 21
                NewVal = 32

            Case "Button8_1"
                ParamID = 21
                NewVal = 64

            ' ---------------------------------

            Case "Button12_0"
                ParamID = 18
                NewVal = 96

            Case "Button12_1"
                ParamID = 18
                NewVal = 64

            Case "Button12_2"
                ParamID = 18
                NewVal = 32

            Case "Button12_3"
                ParamID = 18
                NewVal = 0

            ' ---------------------------------

            Case "Button15_0"
                ParamID = 17
                NewVal = 0

            Case "Button15_1"
                ParamID = 17
                NewVal = 64

            ' ---------------------------------

            Case "Slider25"
                ' Only sets the flag; the bender goes out as a pitch-bend message built from
                ' Value, so ParamID and NewVal are not used for it.
                PitchBend = True

            ' ---------------------------------

            Case Else
                Debug.Print(ControlName)
        End Select

        ' Control change with status &HB0, controller number MidiCcBaseVal + ParamID and data
        ' NewVal.
        If Not PitchBend Then
            ' CC Value
            wdwMain.MidiOutShort(&HB0, MidiCcBaseVal + ParamID, NewVal)
        Else
            ' The bender slider spans -8192 to 8191; adding 8192 shifts it to the 14-bit
            ' pitch-bend range 0 to 16383, with 8192 as the centre.
            Value = Value + 8192

            ' The 14-bit value is split into two 7-bit data bytes. Example: Value 1000 becomes
            ' 9192, so LSB = 9192 Mod 128 = 104 and MSB = 9192 \ 128 = 71. The extremes -8192 and
            ' 8191 give 0/0 and 127/127.
            Dim LSB As Byte = (Value Mod 128)
            Dim MSB As Byte = (Value \ 128)

            ' Status &HE0 is pitch bend, and its data bytes go least significant first.
            wdwMain.MidiOutShort(&HE0, LSB, MSB)
        End If
    End Sub


    ''' <summary>
    ''' Applies one received parameter value to the matching control. Param may arrive as a
    ''' controller number (71 or above) or, when below MidiCcBaseVal, is used as an index unchanged.
    ''' Indices 0 to 15 are sliders that take Value as is, and 16 to 24 are button groups decoded by
    ''' value range. Indices above 24 match no case and are ignored.
    ''' </summary>
    Public Sub IncomingCC(Param As Byte, Value As Byte)
        ' Example: controller 76 becomes index 5 and updates Slider1; a raw 5 skips the
        ' subtraction and reaches the same case.
        If Param >= MidiCcBaseVal Then
            ' Remove MidiCcBaseVal from parameter
            Param -= MidiCcBaseVal
        End If

        Select Case Param
            Case 0
                ' LFO Rate
                UpdateSlider("Slider11", Value)

            Case 1
                ' PW
                UpdateSlider("Slider10", Value)

            Case 2
                ' VCF: A
                UpdateSlider("Slider22", Value)

            Case 3
                UpdateSlider("Slider18", Value)

            Case 4
                ' VCO: PW Mod
                UpdateSlider("Slider9", Value)

            Case 5
                ' VCO: PW Manual
                UpdateSlider("Slider1", Value)

            Case 6
                ' VCA: Level
                UpdateSlider("Slider24", Value)

            Case 7
                ' VCF: HPF
                UpdateSlider("Slider14", Value)

            Case 8
                ' VCA: A
                UpdateSlider("Slider23", Value)

            Case 9
                ' VCA: R
                UpdateSlider("Slider21", Value)

            Case 10
                ' VCA: D
                UpdateSlider("Slider20", Value)

            Case 11
                ' VCA: S
                UpdateSlider("Slider19", Value)

            Case 12
                ' VCF: R
                UpdateSlider("Slider17", Value)

            Case 13
                ' VCF: S
                UpdateSlider("Slider16", Value)

            Case 14
                ' VCF: D
                UpdateSlider("Slider13", Value)

            Case 15
                ' VCO: Manual
                UpdateSlider("Slider4", Value)

            Case 16
                ' Two-way groups split at 64: 0 to 63 selects one button and 64 to 127 the other,
                ' so the 0 and 64 that OutgoingCC sends land in different halves.
                Select Case Value
                    Case 0 To 63
                        ' Mono
                        UpdateButton("Button5_0", True)
                        UpdateButton("Button5_1", False)
                    Case Else
                        ' Poly
                        UpdateButton("Button5_0", False)
                        UpdateButton("Button5_1", True)
                End Select

            Case 17
                Select Case Value
                    Case 0 To 63
                        ' Hold
                        UpdateButton("Button15_0", True)
                        UpdateButton("Button15_1", False)
                    Case Else
                        ' Off
                        UpdateButton("Button15_0", False)
                        UpdateButton("Button15_1", True)
                End Select

            Case 18
                ' Four-way groups split into quarters of 32, and each branch sets every button in
                ' the group so exactly one ends up selected. Example: value 70 falls in 64 to 95
                ' and selects Button12_1, the button that OutgoingCC sends as 64.
                Select Case Value
                    Case 0 To 31
                        'Pulse
                        UpdateButton("Button12_0", False)
                        UpdateButton("Button12_1", False)
                        UpdateButton("Button12_2", False)
                        UpdateButton("Button12_3", True)

                    Case 32 To 63
                        'Square
                        UpdateButton("Button12_0", False)
                        UpdateButton("Button12_1", False)
                        UpdateButton("Button12_2", True)
                        UpdateButton("Button12_3", False)

                    Case 64 To 95
                        'Saw
                        UpdateButton("Button12_0", False)
                        UpdateButton("Button12_1", True)
                        UpdateButton("Button12_2", False)
                        UpdateButton("Button12_3", False)

                    Case Else
                        'Off
                        UpdateButton("Button12_0", True)
                        UpdateButton("Button12_1", False)
                        UpdateButton("Button12_2", False)
                        UpdateButton("Button12_3", False)
                End Select

            Case 19
                ' The halves are reversed relative to button order: 0 to 63 selects Button3_1,
                ' matching the 0 that Button3_1 sends.
                Select Case Value
                    Case 0 To 63
                        ' Off
                        UpdateButton("Button3_0", False)
                        UpdateButton("Button3_1", True)
                    Case Else
                        ' On
                        UpdateButton("Button3_0", True)
                        UpdateButton("Button3_1", False)
                End Select


            Case 20
                Select Case Value
                    Case 0 To 31
                        UpdateButton("Button0_0", False)
                        UpdateButton("Button0_1", False)
                        UpdateButton("Button0_2", False)
                        UpdateButton("Button0_3", True)


                    Case 32 To 63
                        UpdateButton("Button0_0", False)
                        UpdateButton("Button0_1", False)
                        UpdateButton("Button0_2", True)
                        UpdateButton("Button0_3", False)

                    Case 64 To 95
                        UpdateButton("Button0_0", False)
                        UpdateButton("Button0_1", True)
                        UpdateButton("Button0_2", False)
                        UpdateButton("Button0_3", False)

                    Case Else
                        UpdateButton("Button0_0", True)
                        UpdateButton("Button0_1", False)
                        UpdateButton("Button0_2", False)
                        UpdateButton("Button0_3", False)
                End Select

            Case 21
                ' Button8_0 sends 32, which falls in this lower half, and Button8_1 sends 64,
                ' which falls in the upper half.
                Select Case Value
                    Case 0 To 63
                        ' Kybd
                        UpdateButton("Button8_0", True)
                        UpdateButton("Button8_1", False)
                    Case Else
                        ' Velo
                        UpdateButton("Button8_0", False)
                        UpdateButton("Button8_1", True)
                End Select

            Case 22
                Select Case Value
                    Case 0 To 31
                        UpdateButton("Button6_0", False)
                        UpdateButton("Button6_1", False)
                        UpdateButton("Button6_2", False)
                        UpdateButton("Button6_3", True)


                    Case 32 To 63
                        UpdateButton("Button6_0", False)
                        UpdateButton("Button6_1", False)
                        UpdateButton("Button6_2", True)
                        UpdateButton("Button6_3", False)

                    Case 64 To 95
                        UpdateButton("Button6_0", False)
                        UpdateButton("Button6_1", True)
                        UpdateButton("Button6_2", False)
                        UpdateButton("Button6_3", False)

                    Case Else
                        UpdateButton("Button6_0", True)
                        UpdateButton("Button6_1", False)
                        UpdateButton("Button6_2", False)
                        UpdateButton("Button6_3", False)
                End Select

            Case 23
                Select Case Value
                    ' Quarters map to buttons out of order (0 to 31 to _0, 32 to 63 to _3, 64 to
                    ' 95 to _2, 96 to 127 to _1), mirroring the values OutgoingCC assigns.
                    Case 0 To 31
                        UpdateButton("Button7_0", True)
                        UpdateButton("Button7_1", False)
                        UpdateButton("Button7_2", False)
                        UpdateButton("Button7_3", False)

                    Case 32 To 63
                        UpdateButton("Button7_0", False)
                        UpdateButton("Button7_1", False)
                        UpdateButton("Button7_2", False)
                        UpdateButton("Button7_3", True)


                    Case 64 To 95
                        UpdateButton("Button7_0", False)
                        UpdateButton("Button7_1", False)
                        UpdateButton("Button7_2", True)
                        UpdateButton("Button7_3", False)

                    Case Else
                        UpdateButton("Button7_0", False)
                        UpdateButton("Button7_1", True)
                        UpdateButton("Button7_2", False)
                        UpdateButton("Button7_3", False)
                End Select

            Case 24
                ' Only three buttons are driven: 32 to 63 selects _0 and 64 to 95 selects _1,
                ' while both 0 to 31 and 96 to 127 fall to Case Else and select Button2_2.
                Select Case Value
                    Case 32 To 63
                        ' LFO: Sine
                        UpdateButton("Button2_0", True)
                        UpdateButton("Button2_1", False)
                        UpdateButton("Button2_2", False)

                    Case 64 To 95
                        ' LFO: Square
                        UpdateButton("Button2_0", False)
                        UpdateButton("Button2_1", True)
                        UpdateButton("Button2_2", False)

                    Case Else
                        ' LFO: Saw
                        UpdateButton("Button2_0", False)
                        UpdateButton("Button2_1", False)
                        UpdateButton("Button2_2", True)

                End Select

        End Select
    End Sub

    ''' <summary>
    ''' Subtracts the 8192 centre, so a value built the way OutgoingCC builds it lands back on the
    ''' bender slider's -8192 to 8191 range; e.g. 8192 shows as 0.
    ''' </summary>
    Public Sub IncomingPitch(Value As Integer)
        UpdateSlider("Slider25", Value - 8192)
    End Sub


    ''' <summary>
    ''' Dispatches a system-exclusive message on its command byte at index 5, and each case reads
    ''' its payload from index 6 on. The array must therefore hold at least six bytes plus whatever
    ''' payload bytes the selected case reads.
    ''' </summary>
    Public Sub IncomingSysex(SysexData() As Byte)
        Select Case SysexData(5)
            ' The channel byte is zero-based: the label shows it plus one and mySynth keeps the
            ' raw value, so 0 displays as 1.
            Case &H11
                ' Change MIDI channel
                wdwMain.lblGeneralMidiCh.Content = SysexData(6) + 1
                wdwMain.mySynth.MidiChannel = SysexData(6)

                ' The label and channel above are updated whether or not a settings window is
                ' assigned.
                If Not wdwSettingsWindow Is Nothing Then
                    wdwSettingsWindow.SysexDataIncoming(SysexData)
                End If

            Case &H13
                ' General MIDI
                Select Case SysexData(6)
                    ' Sub-command 0 carries the channel one byte later, at index 7, with the same
                    ' zero-based convention as &H11; every other sub-command is only shown as hex.
                    Case 0
                        ' Global Channel
                        wdwMain.lblGeneralMidiCh.Content = SysexData(7) + 1
                        wdwMain.mySynth.MidiChannel = SysexData(7)

                    Case Else
                        TS.ShowHexBytes_Input(SysexData, True)

                End Select

            Case &H21
                ' Controller Dump
                IncomingControllerDump(SysexData)

            Case &H23
                ' Synth Engine Dump
                IncomingSynthEngineDump(SysexData)

            Case &H25
                ' Gate Dump
                IncomingGateDump(SysexData)

            Case Else
                ' Debug Output
                TS.ShowHexBytes_Input(SysexData, True)

        End Select
    End Sub


    ''' <summary>
    ''' Only logs and shows the raw bytes; a controller dump updates no control.
    ''' </summary>
    Sub IncomingControllerDump(SysexData() As Byte)
        Debug.Print("IncomingControllerDump")

        TS.ShowHexBytes_Input(SysexData, True)
    End Sub


    Sub IncomingSynthEngineDump(SysexData() As Byte)
        Debug.Print("IncomingSynthEngineDump")
        TS.ShowHexBytes_Input(SysexData, True)

        ' Exactly 32 bytes are required; any other length updates nothing. The parameter values
        ' sit at indices 6 to 30, and the loop reads them in order as parameters 0 to 24. The base
        ' is added before calling IncomingCC so its subtraction gives back i; e.g. byte 6 becomes
        ' controller 71, index 0, Slider11.
        If SysexData.Length = 32 Then
            ' Update controllers
            For i As Integer = 0 To 24
                IncomingCC(i + MidiCcBaseVal, SysexData(i + 6))
            Next
        Else
            Debug.Print("SysEx Error!")
        End If
    End Sub


    ''' <summary>
    ''' Byte 6 holds the gate state. For voice N the code tests it with TS.GetBit at position N - 1
    ''' and gives label lblVoiceN the VoiceActive or VoiceInactive style from the main window's
    ''' resources.
    ''' </summary>
    Sub IncomingGateDump(SysexData() As Byte)
        Dim lblVoice As Label

        ' Update Voices
        For Voice As Integer = 1 To 4
            ' FindName returns Nothing when no element with that name is registered, and such a
            ' voice is skipped instead of failing.
            lblVoice = wdwMain.FindName("lblVoice" & Voice.ToString)

            If Not lblVoice Is Nothing Then
                If TS.GetBit(SysexData(6), Voice - 1) Then
                    lblVoice.Style = wdwMain.Resources("VoiceActive")
                Else
                    lblVoice.Style = wdwMain.Resources("VoiceInactive")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds this model's control panel. Group boxes are added first, and sliders and button
    ''' groups are then placed inside each group by its name. The voice indicators, the bender and
    ''' the keyboard follow. Every slider uses the 0 to 127 controller range except the bender,
    ''' whose -8192 to 8191 range matches the pitch-bend handling in OutgoingCC and IncomingPitch.
    ''' BuildKB reads the canvas's ActualWidth and ActualHeight, which WPF reports as 0 before the
    ''' first layout pass.
    ''' </summary>
    Public Sub GenerateControls()
        ' Reset before any control is added, so counting starts at zero on every rebuild.
        wdwMain.ctrlCounter = 0

        ' Adjust height of stuff
        wdwMain.gridControls.Height = 190
        wdwMain.Height = 700

        ' LFO --------------------------------------------------------------------------------------
        AddGroupBox(5, 5, 115, "LFO", "grpLFO")

        ' Group boxes sit side by side: each group's x equals the previous group's x plus its
        ' third argument plus 5. For example, LFO starts at 5 with 115 and ends at 120, and VCO
        ' starts at 125. Inside a group, controls step 50 units apart from x 10.
        AddButtonGrp(10, 0, {"Sine", "Square", "Saw", "InvSaw"}, "WF", "grpLFO")
        AddSlider(60, 0, "Rate", "grpLFO", 0, 127)

        ' VCO --------------------------------------------------------------------------------------
        AddGroupBox(125, 5, 315, "VCO", "grpVCO")

        AddButtonGrp(10, 0, {"16'", "8'", "4'"}, "Range", "grpVCO")
        AddButtonGrp(60, 0, {"On", "Off"}, "Sub", "grpVCO")
        AddSlider(110, 0, "Mod", "grpVCO", 0, 127)
        AddButtonGrp(160, 0, {"Manual", "Mod"}, "PW", "grpVCO")
        AddButtonGrp(210, 0, {"4", "3", "2", "1"}, "PW", "grpVCO")
        AddButtonGrp(260, 0, {"Off", "Saw", "Square", "Pulse"}, "Waveform", "grpVCO")

        ' Noise generator --------------------------------------------------------------------------------------
        AddGroupBox(445, 5, 65, "Noise", "grpNoise")

        AddButtonGrp(10, 0, {"Off", "On"}, "Noise", "grpNoise")

        ' VCF --------------------------------------------------------------------------------------
        AddGroupBox(515, 5, 565, "VCF", "grpVCF")
        AddSlider(10, 0, "HPF", "grpVCF", 0, 127)
        AddSlider(60, 0, "Cutoff", "grpVCF", 0, 127)
        AddSlider(110, 0, "Resonance", "grpVCF", 0, 127)
        AddButtonGrp(160, 0, {"3", "2", "1", "0"}, "Kbd Trk", "grpVCF")
        AddSlider(210, 0, "Mod", "grpVCF", 0, 127)
        AddSlider(260, 0, "Env Mod", "grpVCF", 0, 127)
        AddButtonGrp(310, 0, {"Norm", "Inv"}, "Env Pol.", "grpVCF")
        AddSlider(360, 0, "A", "grpVCF", 0, 127)
        AddSlider(410, 0, "D", "grpVCF", 0, 127)
        AddSlider(460, 0, "S", "grpVCF", 0, 127)
        AddSlider(510, 0, "R", "grpVCF", 0, 127)

        ' VCA --------------------------------------------------------------------------------------
        AddGroupBox(1085, 5, 265, "VCA", "grpVCA")
        AddSlider(10, 0, "A", "grpVCA", 0, 127)
        AddSlider(60, 0, "D", "grpVCA", 0, 127)
        AddSlider(110, 0, "S", "grpVCA", 0, 127)
        AddSlider(160, 0, "R", "grpVCA", 0, 127)
        AddSlider(210, 0, "Level", "grpVCA", 0, 127)

        ' Voice Assignment Indicator --------------------------------------------------------------------------------------
        wdwMain.grpVoices.Width = 150
        ' Four indicators, one per voice, at y 20 to 110 in steps of 30; IncomingGateDump looks
        ' them up as voices 1 to 4.
        AddVoice(40, 20, 1)
        AddVoice(40, 50, 2)
        AddVoice(40, 80, 3)
        AddVoice(40, 110, 4)

        ' Modulation / Pitch Bend --------------------------------------------------------------------------------------
        wdwMain.grpModulation.Width = 150
        ' This range is exactly what OutgoingCC shifts by +8192 into 0 to 16383 for the pitch-bend
        ' message.
        AddHSlider(20, 50, "Bender", "gridModulation", -8192, 8191)


        ' Keyboard  --------------------------------------------------------------------------------------------------------
        BuildKB(KeyboardLowestKey, KeyboardHighestKey, wdwMain.cnvKeyboard.ActualWidth, wdwMain.cnvKeyboard.ActualHeight)
    End Sub
End Class
