' Main editor window that connects on-screen controls and a clickable keyboard to a synthesizer
' over MIDI through a Midi_IO instance. Sliders and toggle buttons turn their control names and
' values into outgoing CC calls on mySynth, and keyboard rectangles send note on/off through
' MidiOutShort and MidiOut. Incoming MIDI events are raised by Midi_IO, filtered to the open input
' handle and marshalled onto the UI thread before being decoded. A one-second timer sends a sysex
' identity request and resets the synth model when no matching sysex reply arrived since the
' previous tick.
Imports System
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Windows.Shapes

Partial Public Class MainWindow

    ''' <summary>
    ''' Registry location read at startup for MIDIOpenOnStart, MIDIIn and MIDIOut.
    ''' </summary>
    Public Const regKey As String = "HKEY_CURRENT_USER\Software\PelriTra\PelriTraEditor\Settings"
    Public ctrlCounter As Integer = 0

    Public WithEvents MIDI As New Midi_IO.Midi_IO
    ''' <summary>
    ''' Port handles use 0 to mean "not open", which is what the closing handler tests before
    ''' closing.
    ''' </summary>
    Public hMidiOut As UInteger = 0
    Public hMidiIn As UInteger = 0
    Public strMIDIInPort As String = ""
    Public strMIDIOutPort As String = ""

    ''' <summary>
    ''' Shared signature of HandleMidiShort and HandleSysex, so both can be passed to
    ''' Dispatcher.Invoke with a single byte-array argument.
    ''' </summary>
    Private Delegate Sub HandleMidiIn_Delegate(ByVal buffer() As Byte)
    Private NoteToPlay As Byte = 60
    Private NoteOnOff As Boolean = False

    Public mySynth As New SupportedSynth
    ''' <summary>
    ''' Set by HandleSysex when a reply with the expected header arrives, and cleared after each
    ''' timer request, so it covers one timer interval.
    ''' </summary>
    Private gotDeviceResponse As Boolean = False
    Public timerMidiID As New DispatcherTimer
    Private timerSysexPause As Boolean = False
    Public firmwareUpdateResponseCounter As Integer = 0

    Public Sub New()
        InitializeComponent()

        ' Registering the grids in the window's name scope lets FindName locate them by these
        ' names.
        Me.RegisterName("gridModulation", gridModulation)
        Me.RegisterName("gridVoices", gridVoices)

        ' open midi port on startup? Midi Init should be called/started when the window is visible
        If Registry.GetValue(regKey, "MIDIOpenOnStart", 0) Then
            strMIDIInPort = Registry.GetValue(regKey, "MIDIIn", "").ToString
            strMIDIOutPort = Registry.GetValue(regKey, "MIDIOut", "").ToString

            ' Ports are opened by the names stored in the registry, and the status bar shows those
            ' names.
            MIDI.OpenMidiInPort(strMIDIInPort, hMidiIn, 0)
            MIDI.OpenMidiOutPort(strMIDIOutPort, hMidiOut, 0)
            statusMidiIn.Content = "MIDI In: " & strMIDIInPort
            statusMidiOut.Content = "MIDI Out: " & strMIDIOutPort
        End If

        ' The identity poll starts whether or not ports were opened at startup.
        AddHandler timerMidiID.Tick, New EventHandler(AddressOf timerMidiID_Tick)
        timerMidiID.Interval = TimeSpan.FromSeconds(1)
        timerMidiID.Start()
    End Sub

    Private Sub timerMidiID_Tick()
        If Not gotDeviceResponse Then
            ' No reply since the last request, so the synth falls back to model 0 until a device
            ' answers again.
            mySynth.ChangeModel(0)
        End If
        ' Sysex request whose header bytes match the ones HandleSysex accepts as a device
        ' response.
        Dim request() As Byte = {&HF0, 0, &H21, &H6A, 0, 16, &HF7}
        MidiOut(request)
        ' Cleared after sending, so a reply handled before the next tick keeps the current model.
        gotDeviceResponse = False
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        ' properly close midi as running send ptr might crash app on shutdown
        If hMidiIn <> 0 Then
            ' Handles are zeroed after closing, so a second Closing event cannot close them again.
            MIDI.CloseMidiInPort(hMidiIn)
            hMidiIn = 0
        End If
        If hMidiOut <> 0 Then
            MIDI.CloseMidiOutPort(hMidiOut)
            hMidiOut = 0
        End If
    End Sub

#Region "Midi Control Sending"
    Public Sub SliderMove(sender As Object, e As RoutedEventArgs)
        Dim cur As Slider = CType(sender, Slider)
        ' Each slider needs a label named "lbl" plus the slider's name.
        Dim curLbl As Label = CType(FindName("lbl" & cur.Name), Label)

        ' Only whole values are shown and sent. A fractional position such as 63.4 is snapped to
        ' 63 and nothing is sent in this call. Math.Round rounds halves to even, so 62.5 becomes
        ' 62.
        If (cur.Value = Math.Round(cur.Value, 0)) Then
            curLbl.Content = cur.Value
            mySynth.OutgoingCC(cur.Name, CInt(cur.Value))
        Else
            cur.Value = Math.Round(cur.Value, 0)
        End If
    End Sub
    Public Sub SliderReturnToZero(sender As Object, e As RoutedEventArgs)
        Dim cur As Slider = CType(sender, Slider)
        Dim curLbl As Label = CType(FindName("lbl" & cur.Name), Label)

        cur.Value = 0
        curLbl.Content = 0
        ' Sends the reset value so the synth follows the slider back to zero.
        mySynth.OutgoingCC(cur.Name, CInt(cur.Value))
    End Sub

    Public Sub ButtonClick(sender As Object, e As RoutedEventArgs)
        Dim cur As Primitives.ToggleButton = CType(sender, Primitives.ToggleButton)
        ' Button names follow "base_index", e.g. "Wave_2" gives base "Wave" and label "lblWave".
        Dim baseName As String = Split(cur.Name, "_")(0)
        Dim curLbl As Label = CType(FindName("lbl" & baseName), Label)

        curLbl.Content = cur.Content
        ' The full button name, suffix included, tells OutgoingCC which option was picked. The
        ' value argument is 0.
        mySynth.OutgoingCC(cur.Name, 0)

        Dim count As Integer = 0
        ' Makes the buttons behave like a radio group: only the clicked button stays checked. Only
        ' suffixes 0 through 9 are searched.
        Do While count <= 9
            If (Not CType(FindName(baseName & "_" & count.ToString), Primitives.ToggleButton) Is Nothing) Then
                Dim match As Primitives.ToggleButton = CType(FindName(baseName & "_" & count.ToString), Primitives.ToggleButton)
                If match.Name = cur.Name Then
                    match.IsChecked = True
                Else
                    match.IsChecked = False
                End If
            End If
            count += 1
        Loop
    End Sub
#End Region

#Region "Midi Communication"
    ' handles a short midi_in event raised by Midi_IO
    Private Sub MidiInData(ByVal hmi As UInteger, ByVal dwInstance As UInteger, ByVal status As Byte, ByVal data1 As Byte, ByVal data2 As Byte, ByVal dwTimestamp As UInteger) Handles MIDI.MidiInData
        ' Events from any other input handle are ignored.
        If hmi <> hMidiIn Then
            Exit Sub
        End If

        Dim buffer(2) As Byte
        buffer(0) = status
        buffer(1) = data1
        buffer(2) = data2
        If (Dispatcher.CheckAccess()) Then
            HandleMidiShort(buffer)
        Else
            ' Midi_IO may raise the event on another thread. Invoke runs the handler on the UI
            ' thread and waits for it to finish.
            Dispatcher.Invoke(New HandleMidiIn_Delegate(AddressOf HandleMidiShort), buffer)
        End If
    End Sub

    ' handles a long (sysex) midi_in event raised by Midi_IO
    Private Sub MidiInLongdata(ByVal hmi As UInteger, ByVal dwInstance As UInteger, ByVal buffer() As Byte, ByVal dwTimestamp As UInteger) Handles MIDI.MidiInLongdata
        If hmi <> hMidiIn Then
            Exit Sub
        End If

        If (Dispatcher.CheckAccess()) Then
            HandleSysex(buffer)
        Else
            Dispatcher.Invoke(New HandleMidiIn_Delegate(AddressOf HandleSysex), buffer)
        End If
    End Sub

    Private Sub HandleMidiShort(ByVal buffer() As Byte)
        ' The instrument's channel is taken off the status byte, as MidiOutShort adds it, so only
        ' messages on that channel are decoded; every other message goes to the hex display.
        Select Case buffer(0) - mySynth.MidiChannel
            Case &H80
                Keyboard_MidiIn(buffer(1), False)
            Case &H90
                ' A note-on with velocity 0 is treated as a note-off, as MIDI allows.
                If buffer(2) > 0 Then
                    Keyboard_MidiIn(buffer(1), True)
                Else
                    Keyboard_MidiIn(buffer(1), False)
                End If
            Case &HB0
                mySynth.IncomingCC(buffer(1), buffer(2))
            Case &HE0
                ' Pitch bend is rebuilt as a 14-bit value, LSB first. For example, data1 = 0 and
                ' data2 = 64 give 64*128 + 0 = 8192, the centre position.
                mySynth.IncomingPitch(buffer(2) * 128 + buffer(1))
            Case Else
                TS.ShowHexBytes_Input(buffer, True)
        End Select
    End Sub

    Private Sub HandleSysex(ByVal buffer() As Byte)
        ' Needs at least four bytes. Only sysex starting with the same header as the timer request
        ' counts as a reply and is passed to the synth.
        If buffer(0) = &HF0 AndAlso buffer(1) = 0 AndAlso buffer(2) = &H21 AndAlso buffer(3) = &H6A Then
            gotDeviceResponse = True
            mySynth.IncomingSysex(buffer)
        End If
    End Sub

    ''' <summary>
    ''' Turns a multimedia return code into a readable name. Unknown codes come back as hex, and the
    ''' invalid-handle text includes the current output handle.
    ''' </summary>
    Private Function decode_return_code(ret As Integer) As String
        Select Case ret
            Case &H0
                Return "MMSYSERR_NOERROR"
            Case &H5
                Return "MMSYSERR_INVALHANDLE - " & Hex(hMidiOut)
            Case &HC
                Return "MMSYSERR_HANDLEBUSY"
            Case &H40
                Return "MIDIERR_UNPREPARED"
            Case &HB
                Return "MMSYSERR_INVALPARAM"
            Case &H46
                Return "MIDIERR_BADOPENMODE"
            Case &H43
                Return "MIDIERR_NOTREADY"
            ' A decimal literal, unlike the hex cases above.
            Case 21
                Return "MIO_ERR_NoOutBufferAvailable"
        End Select
        Return Hex(ret)
    End Function
#End Region

#Region "Menu Events and Midi In/Out"

    Private Sub mnuSettingsMIDI_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettingsMIDI.Click
        ' menu item => midi settings
        Dim settingsWin As New SettingsWindow
        settingsWin.Owner = Me
        settingsWin.ShowDialog()
    End Sub

    Private Sub mnuSettingsSynth_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettingsSynth.Click
        ' menu item => open additional synth settings
        mySynth.OpenSettingsWindow()
    End Sub

    Private Sub mnuSettingsFWUpdate_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettingsFWUpdate.Click
        ' menu item => open firmware update window
        Dim fw As New WindowFirmwareUpdate
        fw.Owner = Me
        fw.ShowDialog()
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs) Handles btnRefresh.Click
        ' refresh button => all UI update
        mySynth.UpdateUI()
    End Sub

    Public Sub Keyboard_Down(sender As Object, e As RoutedEventArgs)
        Dim cur As Shapes.Rectangle = CType(sender, Shapes.Rectangle)
        ' Sounds the key only while the left button is held, with velocity 100.
        If Mouse.LeftButton = MouseButtonState.Pressed Then
            MidiOutShort(&H90, CType(cur.Tag, Byte), 100)
            ' The rectangle's Tag holds the MIDI note number. Pitch classes 0, 2, 4, 5, 7, 9 and
            ' 11 are white keys, so note 60 gives 0 (white) and 61 gives 1 (black).
            Select Case cur.Tag Mod 12
                Case 0, 2, 4, 5, 7, 9, 11
                    cur.Style = CType(Resources.Item("WhiteKeyPressed"), Style)
                Case Else
                    cur.Style = CType(Resources.Item("BlackKeyPressed"), Style)
            End Select
        End If
    End Sub

    Public Sub Keyboard_Leave(sender As Object, e As RoutedEventArgs)
        Dim cur As Shapes.Rectangle = CType(sender, Shapes.Rectangle)
        ' Leaving a key while the button is held sends note-off, so a drag off a key does not
        ' leave the note hanging.
        If Mouse.LeftButton = MouseButtonState.Pressed Then
            MidiOutShort(&H80, CType(cur.Tag, Byte), 0)
            Select Case cur.Tag Mod 12
                Case 0, 2, 4, 5, 7, 9, 11
                    cur.Style = CType(Resources.Item("WhiteKeyUnpressed"), Style)
                Case Else
                    cur.Style = CType(Resources.Item("BlackKeyUnpressed"), Style)
            End Select
        End If
    End Sub

    Public Sub Keyboard_Up(sender As Object, e As RoutedEventArgs)
        Dim cur As Shapes.Rectangle = CType(sender, Shapes.Rectangle)
        ' Release always sends note-off, whatever the button state.
        MidiOutShort(&H80, CType(cur.Tag, Byte), 0)
        Select Case cur.Tag Mod 12
            Case 0, 2, 4, 5, 7, 9, 11
                cur.Style = CType(Resources.Item("WhiteKeyUnpressed"), Style)
            Case Else
                cur.Style = CType(Resources.Item("BlackKeyUnpressed"), Style)
        End Select
    End Sub

    Private Sub Keyboard_MidiIn(KeyId As Integer, NoteOn As Boolean)
        ' Scans every keyboard rectangle and restyles the one whose Tag equals the incoming note
        ' number. Nothing is drawn for notes with no matching key.
        For Each itm As Rectangle In cnvKeyboard.Children.OfType(Of Rectangle)()
            If itm.Tag = KeyId Then
                Select Case itm.Tag Mod 12
                    Case 0, 2, 4, 5, 7, 9, 11
                        If NoteOn Then
                            itm.Style = CType(Resources.Item("WhiteKeyPressed"), Style)
                        Else
                            itm.Style = CType(Resources.Item("WhiteKeyUnpressed"), Style)
                        End If
                    Case Else
                        If NoteOn Then
                            itm.Style = CType(Resources.Item("BlackKeyPressed"), Style)
                        Else
                            itm.Style = CType(Resources.Item("BlackKeyUnpressed"), Style)
                        End If
                End Select
            End If
        Next
    End Sub


    Private Sub btnSysex_Click(sender As Object, e As RoutedEventArgs) Handles btnSysex.Click
        ' hidden firmware update button, might delete or rename
        Dim fw As New WindowFirmwareUpdate
        fw.Owner = Me
        fw.ShowDialog()
    End Sub

    ''' <summary>
    ''' The synth's channel is added to the status byte. For example, &amp;H90 on channel 2 gives
    ''' &amp;H92.
    ''' </summary>
    Public Sub MidiOutShort(MidiStatus As Byte, Data1 As Byte, Data2 As Byte)
        ' offset status id for midi channel
        MidiOut(New Byte() {MidiStatus + mySynth.MidiChannel, Data1, Data2})
    End Sub

    Public Sub MidiOut(DataBytes() As Byte)
        ' All output goes through the long-message call on the current output handle, both sysex
        ' and 3-byte short messages.
        MIDI.OutLongMsg(hMidiOut, DataBytes)
    End Sub

    Private Sub mnuFileExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuFileExit.Click
        ' menu item => close program
        Close()
    End Sub
#End Region

End Class
