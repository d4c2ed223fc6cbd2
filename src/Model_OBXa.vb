' Fills the main window for the OB-Xa model and handles its sysex messages. SupportedSynth calls
' UpdateGeneralInformation and GenerateControls when the model changes. It then copies
' KeyboardLowestKey and KeyboardHighestKey and forwards sysex whose byte 4 is 17 to IncomingSysex.
' GenerateControls builds every control into named group boxes, and ends by drawing the keyboard
' over the key range held in the two fields.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Public Class Model_OBXa
    Inherits ModelCommon

    Public Sub UpdateGeneralInformation()
        ' Sets the model label and header image and relabels the CPU rows. The second hardware,
        ' bootloader and firmware labels and the four lblCPU2_ cells are hidden, so only one CPU's
        ' details show.
        wdwMain.lblGeneralModel.Content = "Oberheim OB-Xa"
        ' The absolute pack URI names an image in the application's resources, so the path must
        ' match the resource name exactly.
        wdwMain.gridGeneralInfo.Background = New ImageBrush(New Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/VelriTo;component/images/OBXa-Header.jpg", UriKind.Absolute)))
        wdwMain.lblCPU2.Content = "CPU 2"
        wdwMain.lblCPU1.Content = "System CPU"
        wdwMain.lblGeneralHW2.Visibility = Visibility.Hidden
        wdwMain.lblGeneralBL2.Visibility = Visibility.Hidden
        wdwMain.lblGeneralFW2.Visibility = Visibility.Hidden
        wdwMain.lblCPU2_1.Visibility = Visibility.Hidden
        wdwMain.lblCPU2_2.Visibility = Visibility.Hidden
        wdwMain.lblCPU2_3.Visibility = Visibility.Hidden
        wdwMain.lblCPU2_4.Visibility = Visibility.Hidden

    End Sub

    Public Sub IncomingSysex(ByVal SysexData() As Byte)
        ' Byte 5 picks the message kind and byte 6 its sub-kind. There is no length check, so a
        ' message shorter than 7 bytes (8 for the hardware case) throws IndexOutOfRangeException.
        Select Case SysexData(5)
            Case 1      'MIDI Channel
                ' The channel arrives zero-based and is shown one-based: a 0 displays as 1 and a
                ' 15 as 16. Byte plus an Integer literal widens to Integer, so 255 cannot
                ' overflow.
                wdwMain.lblGeneralMidiCh.Content = SysexData(6) + 1
            Case 3      'Hardware
                Select Case SysexData(6)
                    Case 0  'Hardware version upgrade
                        ' Only hardware sub-kind 0 is decoded, with byte 7 handed to the name
                        ' lookup.
                        wdwMain.lblGeneralHW1.Content = GetHardwareName(SysexData(7))
                    Case Else
                        TS.ShowHexBytes_Input(SysexData)
                End Select
            Case Else
                ' Anything not decoded is dumped as hex through TS, which also updates its latency
                ' tracking.
                TS.ShowHexBytes_Input(SysexData)
        End Select


    End Sub

    ''' <summary>
    ''' The range 36 to 96 spans 61 keys. SupportedSynth reads both fields after GenerateControls,
    ''' and BuildKB below uses them. They have no type, so they are Object and their arithmetic is
    ''' late-bound.
    ''' </summary>
    Public KeyboardLowestKey = 36
    Public KeyboardHighestKey = 96
    Public Sub GenerateControls()
        ' Resets the control counter before any Add call so that this model's controls are counted
        ' from zero.
        wdwMain.ctrlCounter = 0
        wdwMain.gridControls.Height = 370
        wdwMain.Height = 880
        'Manual
        AddGroupBox(150, 5, 65, "Manual", "grpManual")
        ' Most sliders use 0 to 127, the range of a 7-bit MIDI data byte.
        AddSlider(10, 0, "Balance", "grpManual", 0, 127)

        'Control
        AddGroupBox(220, 5, 115, "Control", "grpControl")
        AddSlider(10, 0, "Portam.", "grpControl", 0, 127)
        AddButtonGrp(60, 0, {"On", "Off"}, "Unison", "grpControl")
        AddGroupBox(220, 180, 115, "", "grpControl2")
        AddSlider(35, 0, "OSC2 Dtn.", "grpControl2", 0, 127)

        'Modulation
        AddGroupBox(340, 5, 165, "Modulation", "grpMod")
        AddSlider(10, 0, "LFO Rate", "grpMod", 0, 127)
        AddSlider(60, 0, "Freq.", "grpMod", 0, 127)
        AddSlider(110, 0, "PW Depth", "grpMod", 0, 127)
        AddGroupBox(340, 180, 165, "", "grpMod2")
        AddButtonGrp(10, 0, {"Sine", "Square", "S/H"}, "LFO WF", "grpMod2")
        AddButtonGrp(60, 0, {"OSC1", "OSC2", "Filter"}, "Target", "grpMod2")
        AddButtonGrp(110, 0, {"OSC1", "OSC2"}, "PW OSC", "grpMod2")

        'Oscillator
        AddGroupBox(510, 5, 215, "Oscillators", "grpOsc")
        AddSlider(10, 0, "OSC1", "grpOsc", 0, 127)
        AddSlider(85, 0, "PW", "grpOsc", 0, 127)
        AddSlider(160, 0, "OSC2", "grpOsc", 0, 127)
        AddGroupBox(510, 180, 215, "", "grpOsc2")
        AddButtonGrp(10, 0, {"Saw", "Pulse"}, "WF", "grpOsc2")
        AddButtonGrp(60, 0, {"On", "Off"}, "Sync", "grpOsc2")
        AddButtonGrp(110, 0, {"Off", "On"}, "F-Env", "grpOsc2")
        AddButtonGrp(160, 0, {"Saw", "Pulse"}, "WF", "grpOsc2")

        'Filters
        AddGroupBox(730, 5, 265, "Filters", "grpFilter")
        AddSlider(35, 0, "Freq", "grpFilter", 0, 127)
        AddSlider(110, 0, "Resonance", "grpFilter", 0, 127)
        AddSlider(185, 0, "Modulation", "grpFilter", 0, 127)
        AddGroupBox(730, 180, 265, "", "grpFilter2")
        AddButtonGrp(10, 0, {"On", "Off"}, "OSC1", "grpFilter2")
        AddButtonGrp(60, 0, {"Full", "Half", "Off"}, "OSC2", "grpFilter2")
        AddButtonGrp(110, 0, {"On", "Off"}, "Noise", "grpFilter2")
        AddButtonGrp(160, 0, {"On", "Off"}, "4-Pole", "grpFilter2")
        AddButtonGrp(210, 0, {"On", "Off"}, "Kbd-Trk", "grpFilter2")

        'Filter Envelope
        AddGroupBox(1000, 5, 215, "Filter Envelope", "grpFltEnv")
        AddSlider(10, 0, "Attack", "grpFltEnv", 0, 127)
        AddSlider(60, 0, "Decay", "grpFltEnv", 0, 127)
        AddSlider(110, 0, "Sustain", "grpFltEnv", 0, 127)
        AddSlider(160, 0, "Release", "grpFltEnv", 0, 127)
        AddGroupBox(1000, 180, 215, "Loudness Envelope", "grpAmpEnv")
        AddSlider(10, 0, "Attack", "grpAmpEnv", 0, 127)
        AddSlider(60, 0, "Decay", "grpAmpEnv", 0, 127)
        AddSlider(110, 0, "Sustain", "grpAmpEnv", 0, 127)
        AddSlider(160, 0, "Release", "grpAmpEnv", 0, 127)


        'Voice Struct
        wdwMain.grpVoices.Width = 120
        ' Eight voices; the second argument steps by 20, from 5 to 145.
        AddVoice(30, 5, 1)
        AddVoice(30, 25, 2)
        AddVoice(30, 45, 3)
        AddVoice(30, 65, 4)
        AddVoice(30, 85, 5)
        AddVoice(30, 105, 6)
        AddVoice(30, 125, 7)
        AddVoice(30, 145, 8)

        'Modulation
        wdwMain.grpModulation.Width = 180
        AddSlider(40, 15, "Mod.", "gridModulation", 0, 127)
        ' Pitch is the only symmetric range, -63 to 63, centred on zero.
        AddSlider(100, 15, "Pitch", "gridModulation", -63, 63)

        'Keyboard##########
        BuildKB(KeyboardLowestKey, KeyboardHighestKey, wdwMain.cnvKeyboard.ActualWidth, wdwMain.cnvKeyboard.ActualHeight)
    End Sub

End Class
