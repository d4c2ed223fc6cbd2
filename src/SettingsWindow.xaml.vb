' Settings dialog for choosing MIDI ports. It lists the main window's valid input and output ports
' and preselects the names stored on the main window. Whenever a selection changes, it saves the
' choice to the registry, updates the status bar and reopens the port. The open port handles and
' port names live on MainWindow and are shared with it. An open-on-start flag is also stored under
' the same current-user registry key.
Imports System.Windows
Imports System.Runtime.InteropServices
Imports Midi_IO.Midi_IO.Windows.Multimedia
Imports Microsoft.Win32
Public Class SettingsWindow
    ''' <summary>
    ''' Assumes the main window is the first application window. Field initializers run before the
    ''' body of New, so MIDI is set before populateMidiPorts uses it.
    ''' </summary>
    Dim wdwMain As MainWindow = Application.Current.Windows(0)
    Dim MIDI As Midi_IO.Midi_IO = wdwMain.MIDI

    Private Const regKey As String = "HKEY_CURRENT_USER\Software\PelriTra\PelriTraEditor\Settings"

    Public Sub New()
        InitializeComponent()
        populateMidiPorts()
        ' GetValue returns the default 1 when the value is absent, giving a checked box. Setting
        ' the box to checked raises Checked, which writes the value back.
        chkSave.IsChecked = Registry.GetValue(regKey, "MIDIOpenOnStart", 1)
    End Sub

    ''' <summary>
    ''' Invalid ports are skipped, so combo indices count only valid ports. If input port 0 is
    ''' invalid, port 1 gets combo index 0. That combo index is what MidiInOpen and MidiOutOpen pass
    ''' on.
    ''' </summary>
    Private Sub populateMidiPorts()
        'MIDI In Port
        cmbMidiInPorts.Items.Clear()
        Dim MidiInPortCount As Integer = MIDI.MidiInPorts.Count
        For i As Integer = 1 To MidiInPortCount
            ' Check if MidiDevice is ok, or is showing Error information
            If Not MIDI.MidiInPorts(i - 1).invalidPort Then
                cmbMidiInPorts.Items.Add(MIDI.MidiInPorts(i - 1).portName)
                ' A name match selects the entry just added; setting SelectedIndex raises
                ' SelectionChanged.
                If MIDI.MidiInPorts(i - 1).portName = wdwMain.strMIDIInPort Then
                    cmbMidiInPorts.SelectedIndex = cmbMidiInPorts.Items.Count - 1
                End If
            End If
        Next i

        ' With no stored port name, the first listed port is chosen.
        If wdwMain.strMIDIInPort = "" Then cmbMidiInPorts.SelectedIndex = 0

        'MIDI Out Port
        cmbMidiOutPorts.Items.Clear()
        Dim MidiOutPortCount As Integer = MIDI.MidiOutPorts.Count
        For i As Integer = 1 To MidiOutPortCount
            ' Check if MidiDevice is ok, or is showing Error information
            If Not MIDI.MidiOutPorts(i - 1).invalidPort Then
                cmbMidiOutPorts.Items.Add(MIDI.MidiOutPorts(i - 1).portName)
                If MIDI.MidiOutPorts(i - 1).portName = wdwMain.strMIDIOutPort Then
                    cmbMidiOutPorts.SelectedIndex = cmbMidiOutPorts.Items.Count - 1
                End If
            End If
        Next i
        If wdwMain.strMIDIOutPort = "" Then cmbMidiOutPorts.SelectedIndex = 0

    End Sub


    '### MIDI Input and Output ###

    Public Sub MidiInOpen()
        ' Opens the selected port into the main window's handle, then records its name so the next
        ' populate preselects it.
        If cmbMidiInPorts.SelectedItem IsNot Nothing Then
            Dim tmpMidiInPort As String = cmbMidiInPorts.SelectedItem.ToString()
            MIDI.OpenMidiInPort(tmpMidiInPort, wdwMain.hMidiIn, cmbMidiInPorts.SelectedIndex)
            wdwMain.strMIDIInPort = tmpMidiInPort

        End If
    End Sub

    Public Sub MidiOutOpen()
        If cmbMidiOutPorts.SelectedItem IsNot Nothing Then
            Dim tmpMidiOutPort As String = cmbMidiOutPorts.SelectedItem.ToString()
            MIDI.OpenMidiOutPort(tmpMidiOutPort, wdwMain.hMidiOut, cmbMidiOutPorts.SelectedIndex)
            wdwMain.strMIDIOutPort = tmpMidiOutPort

        End If
    End Sub

    Public Sub MidiInClose()
        ' Compares against the handle's default value. Resetting it afterwards makes a second
        ' close do nothing.
        If wdwMain.hMidiIn <> Nothing Then
            MIDI.CloseMidiInPort(wdwMain.hMidiIn)
            wdwMain.hMidiIn = Nothing
        End If

    End Sub

    Public Sub MidiOutClose()
        If wdwMain.hMidiOut <> Nothing Then
            MIDI.CloseMidiOutPort(wdwMain.hMidiOut)
            wdwMain.hMidiOut = Nothing
        End If

    End Sub

#Region "Toolbar"
    Private Sub chkSave_Checked(sender As Object, e As RoutedEventArgs) Handles chkSave.Checked
        ' Stored as a DWORD: 1 when checked, 0 when unchecked.
        Registry.SetValue(regKey, "MIDIOpenOnStart", 1, Microsoft.Win32.RegistryValueKind.DWord)
    End Sub

    Private Sub chkSave_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkSave.Unchecked
        Registry.SetValue(regKey, "MIDIOpenOnStart", 0, Microsoft.Win32.RegistryValueKind.DWord)
    End Sub

    Private Sub cmbMidiInPorts_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cmbMidiInPorts.SelectionChanged
        ' The order is: save the name, show it, close the old handle, then open the new one.
        ' Closing first releases the previous port before the handle field is reused.
        Registry.SetValue(regKey, "MIDIIn", cmbMidiInPorts.SelectedItem.ToString(), Microsoft.Win32.RegistryValueKind.String)
        wdwMain.statusMidiIn.Content = "MIDI In: " + cmbMidiInPorts.SelectedItem.ToString()
        MidiInClose()
        MidiInOpen()

    End Sub

    Private Sub cmbMidiOutPorts_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cmbMidiOutPorts.SelectionChanged
        Registry.SetValue(regKey, "MIDIOut", cmbMidiOutPorts.SelectedItem.ToString(), Microsoft.Win32.RegistryValueKind.String)
        wdwMain.statusMidiOut.Content = "MIDI Out: " + cmbMidiOutPorts.SelectedItem.ToString()
        MidiOutClose()
        MidiOutOpen()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Close()
    End Sub

#End Region

End Class
