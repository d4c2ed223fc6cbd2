' Holds the settings dialog that mirrors a set of synth parameters between WPF controls and SysEx
' messages sent through the main window's MidiOut. The constructor fills the channel list, sends
' one fixed message and then wires the control events. SysexDataIncoming copies bytes 6 to 10 of a
' received message into the controls. Each handler rebuilds one nine-byte message that differs
' only in its parameter byte (index 6) and value byte (index 7). Mode and resolution share one
' byte table between reading and writing, and the bit masks use the same layout in both
' directions.
Imports System.Windows
Imports System.Windows.Controls

Public Class JP4_SettingsWindow

    ''' <summary>
    ''' Taken as the first window of the running application and cast to MainWindow; every outgoing
    ''' message and the channel label go through it.
    ''' </summary>
    Private wdwMain As MainWindow = Application.Current.Windows(0)

    ''' <summary>
    ''' Set to False while SysexDataIncoming updates the controls, so that MidiChannelChanged does
    ''' not send the channel back while the values are being loaded.
    ''' </summary>
    Private LoadFinished As Boolean = False


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' --------------------------------------------
        ' MIDI general MIDI Channel
        For i As Integer = 1 To 16
            ' The items hold the text "1" to "16" at indexes 0 to 15, so a zero-based channel byte
            ' can be used directly as SelectedIndex.
            Dim CBI As New ComboBoxItem
            CBI.Content = i.ToString
            cmbMidiChannel.Items.Add(CBI)
        Next
        ' Set before the SelectionChanged handler is attached, so this default sends nothing.
        cmbMidiChannel.SelectedIndex = 0

        ' --------------------------------------------
        ' MIDI ARP Resolution
        optArpSync4.IsChecked = True

        Dim SysExMsg() As Byte
        ' Starts with F0 and ends with F7, the standard MIDI SysEx framing, and is sent once each
        ' time the window is built.
        SysExMsg = {&HF0, &H0, &H21, &H6A, &H10, &H10, &HF7}
        wdwMain.MidiOut(SysExMsg)

        ' Click is raised only by user interaction, not when IsChecked is set in code, so loading
        ' values in SysexDataIncoming does not resend them through these handlers.
        AddHandler optArpSync2.Click, AddressOf ArpResolutionChanged
        AddHandler optArpSync4.Click, AddressOf ArpResolutionChanged
        AddHandler optArpSync6.Click, AddressOf ArpResolutionChanged
        AddHandler optArpSync8.Click, AddressOf ArpResolutionChanged
        AddHandler optArpSync12.Click, AddressOf ArpResolutionChanged
        AddHandler optArpSync16.Click, AddressOf ArpResolutionChanged
        AddHandler optArpSyncDisable.Click, AddressOf ArpResolutionChanged

        AddHandler optArpMode1.Click, AddressOf ArpModeChanged
        AddHandler optArpMode2.Click, AddressOf ArpModeChanged
        AddHandler optArpMode3.Click, AddressOf ArpModeChanged
        AddHandler optArpModeDef.Click, AddressOf ArpModeChanged
        AddHandler optArpModeChord.Click, AddressOf ArpModeChanged

        AddHandler chkVoiceDefeat1.Click, AddressOf VoiceDefeatSelectionChanged
        AddHandler chkVoiceDefeat2.Click, AddressOf VoiceDefeatSelectionChanged
        AddHandler chkVoiceDefeat3.Click, AddressOf VoiceDefeatSelectionChanged
        AddHandler chkVoiceDefeat4.Click, AddressOf VoiceDefeatSelectionChanged

        AddHandler chkOverridePanel.Click, AddressOf OverrideSelectionChanged
        AddHandler chkOverrideKeyboard.Click, AddressOf OverrideSelectionChanged
        AddHandler chkOverrideWheel.Click, AddressOf OverrideSelectionChanged
        AddHandler chkOverrideSynthParam.Click, AddressOf OverrideSelectionChanged
        AddHandler chkOverrideSynthGate.Click, AddressOf OverrideSelectionChanged

        AddHandler cmbMidiChannel.SelectionChanged, AddressOf MidiChannelChanged

    End Sub

    Public Sub SysexDataIncoming(SysexData() As Byte)

        LoadFinished = False

        ' A byte above 15 has no matching item, because the list has only 16 entries.
        cmbMidiChannel.SelectedIndex = SysexData(6)

        ' A value not in this table leaves the previous radio selection unchanged;
        ' ArpResolutionChanged uses the same table in reverse.
        If SysexData(7) = &H30 Then optArpSync2.IsChecked = True
        If SysexData(7) = &H18 Then optArpSync4.IsChecked = True
        If SysexData(7) = &H10 Then optArpSync6.IsChecked = True
        If SysexData(7) = &HC Then optArpSync8.IsChecked = True
        If SysexData(7) = &H8 Then optArpSync12.IsChecked = True
        If SysexData(7) = &H6 Then optArpSync16.IsChecked = True
        If SysexData(7) = &H0 Then optArpSyncDisable.IsChecked = True

        Debug.Print("ArpOctave: " & SysexData(8))


        If SysexData(8) = 1 Then optArpMode1.IsChecked = True
        If SysexData(8) = 2 Then optArpMode2.IsChecked = True
        If SysexData(8) = 3 Then optArpMode3.IsChecked = True
        If SysexData(8) = 0 Then optArpModeDef.IsChecked = True
        If SysexData(8) = 9 Then optArpModeChord.IsChecked = True


        ' Bits 0 to 3 go to the four voice boxes, the same layout VoiceDefeatSelectionChanged
        ' builds when it sends.
        chkVoiceDefeat1.IsChecked = getBit(SysexData(9), 0)
        chkVoiceDefeat2.IsChecked = getBit(SysexData(9), 1)
        chkVoiceDefeat3.IsChecked = getBit(SysexData(9), 2)
        chkVoiceDefeat4.IsChecked = getBit(SysexData(9), 3)

        chkOverridePanel.IsChecked = getBit(SysexData(10), 0)
        chkOverrideKeyboard.IsChecked = getBit(SysexData(10), 1)
        chkOverrideWheel.IsChecked = getBit(SysexData(10), 2)
        chkOverrideSynthParam.IsChecked = getBit(SysexData(10), 3)
        chkOverrideSynthGate.IsChecked = getBit(SysexData(10), 4)

        LoadFinished = True

    End Sub

    ''' <summary>
    ''' Shifts the wanted bit down to position 0 and masks it; for InputByte 10 (binary 1010) and
    ''' BitNo 1 the shift gives 5, and 5 And 1 is 1, so the result is True.
    ''' </summary>
    Function getBit(InputByte As Byte, BitNo As Byte) As Boolean
        Return ((InputByte >> BitNo) And 1) = 1
    End Function

    Private Sub ArpResolutionChanged()

        ' Stays 0 if no option is checked, which is also the value sent for the disable option.
        Dim arpResolution As Byte = 0

        ' RESOLUTION
        If optArpSync2.IsChecked Then arpResolution = &H30
        If optArpSync4.IsChecked Then arpResolution = &H18
        If optArpSync6.IsChecked Then arpResolution = &H10
        If optArpSync8.IsChecked Then arpResolution = &HC
        If optArpSync12.IsChecked Then arpResolution = &H8
        If optArpSync16.IsChecked Then arpResolution = &H6
        If optArpSyncDisable.IsChecked Then arpResolution = &H0

        Dim SysExMsg() As Byte
        SysExMsg = {&HF0, &H0, &H21, &H6A, &H10, &H14, &H1, arpResolution, &HF7}

        wdwMain.MidiOut(SysExMsg)

    End Sub

    Private Sub ArpModeChanged()

        ' Zero is sent both for the default option and when nothing is checked; chord mode is sent
        ' as 9.
        Dim arpMode As Byte = 0

        ' mode entspricht octave direct
        If optArpMode1.IsChecked Then arpMode = 1
        If optArpMode2.IsChecked Then arpMode = 2
        If optArpMode3.IsChecked Then arpMode = 3

        If optArpModeDef.IsChecked Then arpMode = 0

        If optArpModeChord.IsChecked Then arpMode = 9

        Dim SysExMsg() As Byte
        SysExMsg = {&HF0, &H0, &H21, &H6A, &H10, &H14, &H2, arpMode, &HF7}

        wdwMain.MidiOut(SysExMsg)

    End Sub

    Private Sub VoiceDefeatSelectionChanged()

        ' Each box adds its own power of two, so checking boxes 1 and 3 gives 1 + 4 = 5.
        Dim DefeatedVoices As Byte = 0


        If chkVoiceDefeat1.IsChecked Then DefeatedVoices = DefeatedVoices + 1
        If chkVoiceDefeat2.IsChecked Then DefeatedVoices = DefeatedVoices + 2
        If chkVoiceDefeat3.IsChecked Then DefeatedVoices = DefeatedVoices + 4
        If chkVoiceDefeat4.IsChecked Then DefeatedVoices = DefeatedVoices + 8


        Dim SysExMsg() As Byte
        SysExMsg = {&HF0, &H0, &H21, &H6A, &H10, &H14, &H3, DefeatedVoices, &HF7}

        wdwMain.MidiOut(SysExMsg)

    End Sub

    Private Sub OverrideSelectionChanged()

        ' Bits 0 to 4 follow the box order; Panel plus SynthGate gives 1 + 16 = 17.
        Dim OverrideMask As Byte = 0


        If chkOverridePanel.IsChecked Then OverrideMask = OverrideMask + 1 '* 2 ^ 0
        If chkOverrideKeyboard.IsChecked Then OverrideMask = OverrideMask + 2 '* 2 ^ 1
        If chkOverrideWheel.IsChecked Then OverrideMask = OverrideMask + 4 ' * 2 ^ 2
        If chkOverrideSynthParam.IsChecked Then OverrideMask = OverrideMask + 8 '* 2 ^ 3
        If chkOverrideSynthGate.IsChecked Then OverrideMask = OverrideMask + 16 '* 2 ^ 4


        Dim SysExMsg() As Byte
        SysExMsg = {&HF0, &H0, &H21, &H6A, &H10, &H14, &H4, OverrideMask, &HF7}

        wdwMain.MidiOut(SysExMsg)

    End Sub

    Private Sub MidiChannelChanged()
        ' SelectionChanged also fires when SelectedIndex is set in code, so this guard stops a
        ' load from being sent back; it also blocks user changes until the first load has
        ' finished.
        If LoadFinished = False Then Exit Sub

        Dim CBI As ComboBoxItem = cmbMidiChannel.SelectedItem
        ' Turns the shown text back into a zero-based channel, so item "16" is sent as 15.
        Dim MidiChannel As Byte = CByte(CBI.Content) - 1

        Dim SysExMsg() As Byte
        SysExMsg = {&HF0, &H0, &H21, &H6A, &H10, &H14, &H0, MidiChannel, &HF7}

        wdwMain.MidiOut(SysExMsg)

        ' Copies the one-based text to the main window's label after the message is sent.
        wdwMain.lblGeneralMidiCh.Content = CBI.Content

    End Sub

End Class
