' Drives a firmware update that streams a SysEx file to the synth line by line. A file chosen in
' the dialog is checked by its header and indexed into line start offsets in the shared
' FirmwareUpdate state. Start sends the first line itself, then a 5 ms timer polls for the
' device's reply and sends the next line, jumps to a requested line, resends after silence or
' gives up. The main window's timerMidiID is stopped for the whole update and restarted on cancel,
' finish, timeout and close.
Imports Microsoft.Win32
Imports System.IO
Imports System.ComponentModel
Imports System.Windows

Partial Public Class WindowFirmwareUpdate
    ''' <summary>
    ''' Assumes the first open window is the MainWindow; if another window is first, the conversion
    ''' throws.
    ''' </summary>
    Private wdwMain As MainWindow = Application.Current.Windows(0) 'reference for access from Mainwindow

    ''' <summary>
    ''' Ticks every 5 ms while an update runs; each tick either handles one device response or
    ''' counts one silent tick.
    ''' </summary>
    Public timerSysexSendDelay As New System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Silent ticks since the last send or response; drives the resends at 20, 40 and 60 and the
    ''' abort past 100.
    ''' </summary>
    Private NoResponseCount As Integer = 0
    ''' <summary>
    ''' Set by SendFirmwareLine once the last line has gone out; the next response then ends the
    ''' update.
    ''' </summary>
    Private UpdateFinished As Boolean = False

    Public Sub New()
        InitializeComponent()
        lblInstrument.Content = ""
        lblFWVersion.Content = ""
        lblTargetCPU.Content = ""
        lblProgress.Content = ""
        btnStartUpdate.IsEnabled = False
        'Deactivate Firmware Button if synth does not feature a controller
        If wdwMain.mySynth.Model = SynthDef.Models.JP4 Then
            btnFileOpen.IsEnabled = False
        End If

        'Update-Timer for Sysex-Sending delay
        timerSysexSendDelay.Interval = TimeSpan.FromMilliseconds(5)
        AddHandler timerSysexSendDelay.Tick, AddressOf timerSysexSendDelay_Tick
    End Sub

    Private Sub btnFileOpen_Click(sender As Object, e As RoutedEventArgs) Handles btnFileOpen.Click

        Dim myDialog As New OpenFileDialog

        Debug.Print("X HKEY_CURRENT_USER\Software\PelriTra\PelriTraEditor\Settings X")

        ' A missing value gives the "" default, and a missing key gives Nothing, which VB compares
        ' equal to "", so both cases fall back to Documents.
        Dim filePath As String = Registry.GetValue(MainWindow.regKey, "LastFWFolder", "")
        If filePath = "" Then
            myDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Else
            ' A remembered folder that no longer exists also falls back to Documents.
            If IO.Directory.Exists(filePath) Then
                'Open registered Folder
                myDialog.InitialDirectory = filePath
            Else
                myDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            End If
        End If

        myDialog.Filter = "Sysex Files | *.syx"

        ' A cancelled dialog returns False, so the file state and labels stay as they were.
        If myDialog.ShowDialog Then

            ' Resets the shared position and line counters before new bytes replace the old file.
            FirmwareUpdate.CurrentLine = 0
            FirmwareUpdate.FilePosition = 0
            FirmwareUpdate.LineCountTotal = 0
            FirmwareUpdate.FileBytes = File.ReadAllBytes(myDialog.FileName)

            'Verify File: a file shorter than its 9 header bytes is invalid
            If FirmwareUpdate.FileBytes.Length > 8 AndAlso FirmwareUpdate.FileBytes(0) = &HF0 Then
                ' The header must start F0 00 21 6A; any mismatch jumps to InvalidFile.
                If FirmwareUpdate.FileBytes(1) = &H0 Then
                    If FirmwareUpdate.FileBytes(2) = &H21 Then
                        If FirmwareUpdate.FileBytes(3) = &H6A Then
                            ' Byte 6 selects the format; only &H10 is accepted, and byte 4 then
                            ' tells which CPU the firmware targets.
                            Select Case FirmwareUpdate.FileBytes(6)

                                Case &H10 '4 Byte FW-Address -> JP4 Custom Firmware
                                    lblInstrument.Content = "Roland Jupiter-4"
                                    If FirmwareUpdate.FileBytes(4) = &H0 Then
                                        lblTargetCPU.Content = "Key-Assigner CPU"
                                    Else
                                        lblTargetCPU.Content = "Synth-Engine CPU"
                                    End If

                                    ' The folder is remembered only after the header passes.
                                    Registry.SetValue(MainWindow.regKey, "LastFWFolder", Path.GetDirectoryName(myDialog.FileName), RegistryValueKind.String)

                                    lblFilename.Content = Path.GetFileName(myDialog.FileName)
                                    ' Version is shown as byte 7 "." byte 8, for example bytes 1
                                    ' and 3 give "1.3".
                                    lblFWVersion.Content = FirmwareUpdate.FileBytes(7).ToString & "." & FirmwareUpdate.FileBytes(8).ToString

                                    'Fill LinePositions-List
                                    FirmwareUpdate.LinePositions = New Long(1) {}
                                    FirmwareUpdate.LinePositions(0) = 0 'First Line has no F0
                                    ' Each F0 is stored under the number of F7 bytes seen before
                                    ' it, so LinePositions(k) is where line k starts. For F0 … F7
                                    ' F0 … F7 at offsets 0 and 10, this gives {0, 10} and
                                    ' LineCountTotal 2.
                                    For i = 0 To FirmwareUpdate.FileBytes.Count - 1
                                        If FirmwareUpdate.FileBytes(i) = &HF0 Then
                                            ReDim Preserve FirmwareUpdate.LinePositions(FirmwareUpdate.LineCountTotal)
                                            FirmwareUpdate.LinePositions(FirmwareUpdate.LineCountTotal) = i
                                        End If
                                        If FirmwareUpdate.FileBytes(i) = &HF7 Then
                                            FirmwareUpdate.LineCountTotal += 1
                                        End If
                                    Next
                                    prgProgress.Minimum = 0
                                    ' The progress bar counts lines, one per F7 byte.
                                    prgProgress.Maximum = FirmwareUpdate.LineCountTotal
                                    prgProgress.Value = 0
                                    lblProgress.Content = ""
                                    btnStartUpdate.IsEnabled = True
                                Case Else
                                    GoTo InvalidFile
                            End Select
                        Else
                            GoTo InvalidFile
                        End If
                    Else
                        GoTo InvalidFile
                    End If
                Else
                    GoTo InvalidFile
                End If
            Else
                GoTo InvalidFile
            End If

        End If
        Exit Sub

' Reached from every failed header check; Start keeps whatever state it had before.
InvalidFile:
        lblFilename.Content = "Invalid File"
        lblInstrument.Content = ""
        lblFWVersion.Content = ""
        lblTargetCPU.Content = ""
        lblProgress.Content = ""
    End Sub

    ''' <summary>
    ''' Each tick handles at most one response. ResponseReceived and ResponseContent are filled
    ''' elsewhere and cleared here.
    ''' </summary>
    Private Sub timerSysexSendDelay_Tick()
        If FirmwareUpdate.ResponseReceived Then
            Debug.WriteLine("Response: " & FirmwareUpdate.ResponseContent(6))

            NoResponseCount = 0
            FirmwareUpdate.ResponseReceived = False

            ' UpdateFinished is checked only when a response arrives, so the timer keeps polling
            ' until the device answers the last line.
            If UpdateFinished = True Then
                timerSysexSendDelay.Stop()
                wdwMain.timerMidiID.Start()
                btnStartUpdate.Content = "Start Update!"
                btnOK.IsEnabled = True
                btnFileOpen.IsEnabled = True
            End If

            ' Byte 6 of the response is the status code that decides the next step.
            Select Case FirmwareUpdate.ResponseContent(6)
                Case 0 'NACK
                    'Continue Update
                    SendFirmwareLine()
                Case 1 'Request different Packet
                    Debug.WriteLine("Request different Packet")
                    ShowHexBytes_Input(FirmwareUpdate.ResponseContent, True)
                    Dim lineMSB As Integer = FirmwareUpdate.ResponseContent(7) * 128 ' Data Byte 7 = MSB
                    Dim lineNumber As Integer = lineMSB + FirmwareUpdate.ResponseContent(8)
                    FirmwareUpdate.CurrentLine = lineNumber + 1
                    FirmwareUpdate.FilePosition = FirmwareUpdate.LinePositions(lineNumber + 1)
                    SendFirmwareLine()
                Case &H10 'Success
                    lblProgress.Content = "Update Successful!"
                Case &H11 'Fail
                    lblProgress.Content = "Update Failed!"
                Case Else
                    ShowHexBytes_Input(FirmwareUpdate.ResponseContent, True)
            End Select
        Else
            ' Silent ticks are counted only while no response is pending.
            NoResponseCount += 1
        End If

        ' Resends come after 20, 40 and 60 silent ticks; the count goes on across them, so the
        ' update gives up past 100.
        If (NoResponseCount = 20) Or (NoResponseCount = 40) Or (NoResponseCount = 60) Then
            ' SendFirmwareLine resets NoResponseCount to 0, so the tick count is saved and put
            ' back. This lets the later resend thresholds and the abort still be reached.
            Dim SilentTicks As Integer = NoResponseCount
            Debug.WriteLine("Silent Resend!")
            ' Rolls back to the line saved before the last send, so the same line is sent again.
            FirmwareUpdate.FilePosition = FirmwareUpdate.FilePosition_ResendBackup
            FirmwareUpdate.CurrentLine = FirmwareUpdate.CurrentLine_ResendBackup
            SendFirmwareLine()
            NoResponseCount = SilentTicks
        End If

        ' At the nominal 5 ms interval, this needs at least about half a second without any
        ' response.
        If NoResponseCount > 100 Then
            timerSysexSendDelay.Stop()
            wdwMain.timerMidiID.Start()
            btnStartUpdate.Content = "Start Update!"
            btnFileOpen.IsEnabled = True
            btnOK.IsEnabled = True
            lblProgress.Content = "No response from device"
            prgProgress.Value = 0
        End If

    End Sub 'Calls SendFirmwareLine as fast as possible, will be stopped as soon as update is finished or aborted

    ''' <summary>
    ''' Copies bytes from the current line's start up to and including the next F7, sends them as
    ''' one MIDI message and advances CurrentLine by one. It sends at most one line per call.
    ''' </summary>
    Public Sub SendFirmwareLine()
        'Sends the MidiData in FileBytes starting at the position of the current line until the next MSG-End-Byte
        Dim lineBytes() As Byte
        Dim MidiDataLength As Integer = 0
        ' The start comes from the LinePositions index built when the file was opened, not from
        ' FirmwareUpdate.FilePosition.
        Dim filePosition As Long = FirmwareUpdate.LinePositions(FirmwareUpdate.CurrentLine)
        ' Saved before CurrentLine advances, so a silent resend can repeat this same line.
        FirmwareUpdate.CurrentLine_ResendBackup = FirmwareUpdate.CurrentLine

        For i As Long = filePosition To FirmwareUpdate.FileBytes.Length - 1
            Dim byteValue As Byte = FirmwareUpdate.FileBytes(i)
            filePosition = i + 1

            ' The buffer grows by one byte per step, so the message holds exactly the bytes from
            ' the F0 through the F7.
            ReDim Preserve lineBytes(MidiDataLength)

            lineBytes(MidiDataLength) = byteValue
            MidiDataLength += 1

            If byteValue = &HF7 Then
                'unique packet start&end marker found!
                'Send packet, reset MidiDataLength-Counter, Increment CurrentLine-Counter
                FirmwareUpdate.CurrentLine += 1
                ' Clears any stale response, so only a reply that comes after this send is
                ' handled.
                FirmwareUpdate.ResponseReceived = False
                prgProgress.Value = FirmwareUpdate.CurrentLine
                lblProgress.Content = FirmwareUpdate.CurrentLine.ToString & "/" & FirmwareUpdate.LineCountTotal.ToString

                wdwMain.MidiOut(lineBytes)

                ShowHexBytes_Input(lineBytes, False)

                'reset NoResponse-Counter
                NoResponseCount = 0

                Debug.Print("Line " & FirmwareUpdate.CurrentLine.ToString & "/" & FirmwareUpdate.LineCountTotal.ToString)
                Exit For
            End If
        Next
        ' The update counts as finished only when the F7 just sent is the file's last byte;
        ' trailing bytes after it keep the flag False.
        If filePosition = FirmwareUpdate.FileBytes.Length Then
            UpdateFinished = True
        End If
    End Sub 'Sends the whole next line of the file

    Private Sub btnStartUpdate_Click(sender As Object, e As RoutedEventArgs) Handles btnStartUpdate.Click
        ' The button's caption holds the state, so Start and Cancel share one handler.
        If btnStartUpdate.Content = "Start Update!" Then
            ' timerMidiID stays stopped until cancel, timeout, the final response or closing
            ' restarts it.
            wdwMain.timerMidiID.Stop()
            btnStartUpdate.Content = "Cancel"
            btnFileOpen.IsEnabled = False
            btnOK.IsEnabled = False
            UpdateFinished = False
            FirmwareUpdate.CurrentLine = 0
            FirmwareUpdate.FilePosition = 0
            ' The first line is sent directly; each later line goes out from the tick handler
            ' after a response.
            SendFirmwareLine()
            timerSysexSendDelay.Start()
        Else
            ' Cancel only stops sending and resets the display; nothing is sent to the device.
            timerSysexSendDelay.Stop()
            wdwMain.timerMidiID.Start()
            btnStartUpdate.Content = "Start Update!"
            btnFileOpen.IsEnabled = True
            btnOK.IsEnabled = True
            lblProgress.Content = ""
            prgProgress.Value = 0
        End If

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Close()
    End Sub

    ''' <summary>
    ''' Closing mid-update stops the send timer and gives timerMidiID back to the main window.
    ''' </summary>
    Private Sub WindowFirmwareUpdate_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        timerSysexSendDelay.Stop()
        wdwMain.timerMidiID.Start()
    End Sub
End Class
