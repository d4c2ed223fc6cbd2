' Model for the MIDIcore bootloader that drives the shared main window: it sets the
' general-information header and hides the second set of info and CPU labels, shows the MIDI
' channel from incoming SysEx, and lays out the panel controls, voice indicators, modulation
' sliders and on-screen keyboard. All drawing goes through wdwMain and the inherited Add helpers.
' GenerateControls resets the control counter before adding anything, and builds the keyboard last
' from the canvas's measured size.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class Model_Bootloader
    Inherits ModelCommon

    ''' <summary>
    ''' Declared without As, so with Option Strict off these are Object. They span 36 to 96, which
    ''' is 61 keys, and are passed to BuildKB.
    ''' </summary>
    Public KeyboardLowestKey = 36
    Public KeyboardHighestKey = 96

    Public Sub UpdateGeneralInformation()
        wdwMain.lblGeneralModel.Content = "MIDIcore Bootloader"
        wdwMain.gridGeneralInfo.Background = New ImageBrush(New BitmapImage(New Uri("pack://application:,,,/VelriTo;component/images/MIDIcore-Header.jpg", UriKind.Absolute)))
        wdwMain.lblCPU2.Content = "Secondary CPU"
        wdwMain.lblCPU1.Content = "Primary CPU"
        ' Hidden, unlike Collapsed, keeps the space these labels take, so the rest of the info
        ' grid does not shift.
        wdwMain.lblGeneralHW2.Visibility = Visibility.Hidden
        wdwMain.lblGeneralSN2.Visibility = Visibility.Hidden
        wdwMain.lblGeneralBL2.Visibility = Visibility.Hidden
        wdwMain.lblGeneralFW2.Visibility = Visibility.Hidden
        wdwMain.lblCPU2_1.Visibility = Visibility.Hidden
        wdwMain.lblCPU2_2.Visibility = Visibility.Hidden
        wdwMain.lblCPU2_3.Visibility = Visibility.Hidden
        wdwMain.lblCPU2_4.Visibility = Visibility.Hidden
    End Sub

    Public Sub IncomingSysex(ByVal SysexData() As Byte)
        ' Byte 5 selects the message type and byte 6 onward carries its data. Shorter arrays throw
        ' IndexOutOfRangeException: type 1 needs 7 bytes.
        Select Case SysexData(5)
            Case &H1
                'MIDI Channel 
                wdwMain.lblGeneralMidiCh.Content = SysexData(6) + 1
            Case Else
                ' Settings (03), the fixed keyboard range (03 00) among them, have no label here;
                ' they and unrecognised message types are dumped as hex rather than ignored.
                TS.ShowHexBytes_Input(SysexData, True)
        End Select
    End Sub

    Public Sub GenerateControls()
        ' Reset before any Add call, so this layout starts the counter from zero even if another
        ' model's controls were generated earlier.
        wdwMain.ctrlCounter = 0

        wdwMain.gridControls.Height = 370
        wdwMain.Height = 880

        ' Each column starts at the previous column's start plus its width plus 5. For example,
        ' 150 + 65 + 5 gives 220, and 220 + 115 + 5 gives 340. A titled box sits at 5 and an
        ' untitled box of the same width sits below it at 180.
        AddGroupBox(150, 5, 65, "Manual", "grpManual")

        AddSlider(10, 0, "Balance", "grpManual", 0, 127)

        AddGroupBox(220, 5, 115, "Control", "grpControl")
        AddSlider(10, 0, "Portam.", "grpControl", 0, 127)
        AddButtonGrp(60, 0, {"On", "Off"}, "Unison", "grpControl")
        AddGroupBox(220, 180, 115, "", "grpControl2")
        AddSlider(35, 0, "OSC2 Dtn.", "grpControl2", 0, 127)

        AddGroupBox(340, 5, 165, "Modulation", "grpMod")
        AddSlider(10, 0, "LFO Rate", "grpMod", 0, 127)
        AddSlider(60, 0, "Freq.", "grpMod", 0, 127)
        AddSlider(110, 0, "PW Depth", "grpMod", 0, 127)

        AddGroupBox(340, 180, 165, "", "grpMod2")
        AddButtonGrp(10, 0, {"Sine", "Square", "S/H"}, "LFO WF", "grpMod2")
        AddButtonGrp(60, 0, {"OSC1", "OSC2", "Filter"}, "Target", "grpMod2")
        AddButtonGrp(110, 0, {"OSC1", "OSC2"}, "PW OSC", "grpMod2")

        AddGroupBox(510, 5, 215, "Oscillators", "grpOsc")
        AddSlider(10, 0, "OSC1", "grpOsc", 0, 127)
        AddSlider(85, 0, "PW", "grpOsc", 0, 127)
        AddSlider(160, 0, "OSC2", "grpOsc", 0, 127)

        AddGroupBox(510, 180, 215, "", "grpOsc2")
        AddButtonGrp(10, 0, {"Saw", "Pulse"}, "WF", "grpOsc2")
        AddButtonGrp(60, 0, {"On", "Off"}, "Sync", "grpOsc2")
        AddButtonGrp(110, 0, {"Off", "On"}, "F-Env", "grpOsc2")
        AddButtonGrp(160, 0, {"Saw", "Pulse"}, "WF", "grpOsc2")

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

        wdwMain.grpVoices.Width = 120
        ' Eight voice indicators share the same first value and step the second by 20, from 5 to
        ' 145.
        AddVoice(30  , 5, 1)
        AddVoice(30  , 25, 2)
        AddVoice(30  , 45, 3)
        AddVoice(30  , 65, 4)
        AddVoice(30  , 85, 5)
        AddVoice(30  ,105, 6)
        AddVoice(30  ,125, 7)
        AddVoice(30  ,145, 8)

        wdwMain.grpModulation.Width = 180
        ' These sliders are placed in gridModulation instead of a group box added here.
        AddSlider(40, 15, "Mod.", "gridModulation", 0, 127)
        ' The pitch slider is centred on zero (-63 to 63), while every other slider runs from 0 to
        ' 127.
        AddSlider(100, 15, "Pitch", "gridModulation", -63, 63)

        ' ActualWidth and ActualHeight are 0 until WPF has laid out the canvas, so the keyboard is
        ' sized correctly only if this runs after layout.
        BuildKB(KeyboardLowestKey, KeyboardHighestKey, wdwMain.cnvKeyboard.ActualWidth, wdwMain.cnvKeyboard.ActualHeight)

    End Sub

End Class
