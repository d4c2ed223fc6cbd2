' Stand-in for the outside MIDI library that the program was written against, which is neither here
' nor served: only the members that the program calls, handing the real work on to NAudio.Midi.
Imports NAudio.Midi

''' <summary>
''' Opens the system's MIDI ports by name and hands each open port out as a non-zero handle; 0 means
''' not open. Incoming messages are raised with the handle of the port they came in on.
''' </summary>
Public Class Midi_IO

    Public Class MidiPort
        Public portName As String = ""
        ''' <summary>
        ''' True for a device whose capabilities cannot be read.
        ''' </summary>
        Public invalidPort As Boolean = False
    End Class

    Public Event MidiInData(ByVal hmi As UInteger, ByVal dwInstance As UInteger, ByVal status As Byte, ByVal data1 As Byte, ByVal data2 As Byte, ByVal dwTimestamp As UInteger)
    ''' <summary>
    ''' The buffer holds one sysex message from F0 to F7.
    ''' </summary>
    Public Event MidiInLongdata(ByVal hmi As UInteger, ByVal dwInstance As UInteger, ByVal buffer() As Byte, ByVal dwTimestamp As UInteger)

    Private InPorts As New Dictionary(Of UInteger, MidiIn)
    Private OutPorts As New Dictionary(Of UInteger, MidiOut)
    Private LastHandle As UInteger = 0

    ''' <summary>
    ''' Read from the system anew on every call.
    ''' </summary>
    Public ReadOnly Property MidiInPorts As List(Of MidiPort)
        Get
            Return ListPorts(MidiIn.NumberOfDevices, Function(i) MidiIn.DeviceInfo(i).ProductName)
        End Get
    End Property

    Public ReadOnly Property MidiOutPorts As List(Of MidiPort)
        Get
            Return ListPorts(MidiOut.NumberOfDevices, Function(i) MidiOut.DeviceInfo(i).ProductName)
        End Get
    End Property

    Private Function ListPorts(DeviceCount As Integer, GetName As Func(Of Integer, String)) As List(Of MidiPort)
        Dim ports As New List(Of MidiPort)
        For i As Integer = 0 To DeviceCount - 1
            Dim port As New MidiPort
            Try
                port.portName = GetName(i)
            Catch ex As NAudio.MmException
                port.invalidPort = True
            End Try
            ports.Add(port)
        Next
        Return ports
    End Function

    ''' <summary>
    ''' The device is found by its name; the list position that callers pass is not needed for it.
    ''' A name that is not found, or a device that will not open, leaves the handle as it was.
    ''' </summary>
    Public Sub OpenMidiInPort(ByVal portName As String, ByRef handle As UInteger, ByVal index As Integer)
        Dim device As Integer = FindDevice(MidiInPorts, portName)
        If device < 0 Then Exit Sub
        Try
            Dim port As New MidiIn(device)
            Dim h As UInteger = NextHandle()
            AddHandler port.MessageReceived, Sub(sender, e) RaiseEvent MidiInData(h, 0, e.RawMessage And &HFF, (e.RawMessage >> 8) And &HFF, (e.RawMessage >> 16) And &HFF, e.Timestamp)
            AddHandler port.SysexMessageReceived, Sub(sender, e) RaiseEvent MidiInLongdata(h, 0, e.SysexBytes, e.Timestamp)
            ' Without buffers the port drops every sysex message.
            port.CreateSysexBuffers(1024, 16)
            port.Start()
            InPorts(h) = port
            handle = h
        Catch ex As NAudio.MmException
        End Try
    End Sub

    Public Sub OpenMidiOutPort(ByVal portName As String, ByRef handle As UInteger, ByVal index As Integer)
        Dim device As Integer = FindDevice(MidiOutPorts, portName)
        If device < 0 Then Exit Sub
        Try
            Dim port As New MidiOut(device)
            Dim h As UInteger = NextHandle()
            OutPorts(h) = port
            handle = h
        Catch ex As NAudio.MmException
        End Try
    End Sub

    Private Function FindDevice(Ports As List(Of MidiPort), PortName As String) As Integer
        Return Ports.FindIndex(Function(p) Not p.invalidPort AndAlso p.portName = PortName)
    End Function

    Private Function NextHandle() As UInteger
        LastHandle += 1UI
        Return LastHandle
    End Function

    Public Sub CloseMidiInPort(ByVal handle As UInteger)
        Dim port As MidiIn = Nothing
        If InPorts.TryGetValue(handle, port) Then
            InPorts.Remove(handle)
            port.Stop()
            port.Dispose()
        End If
    End Sub

    Public Sub CloseMidiOutPort(ByVal handle As UInteger)
        Dim port As MidiOut = Nothing
        If OutPorts.TryGetValue(handle, port) Then
            OutPorts.Remove(handle)
            port.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Sysex (F0 first) goes out as a long message, anything else as a short message of status and
    ''' two data bytes. A handle that is not open sends nothing.
    ''' </summary>
    Public Sub OutLongMsg(ByVal handle As UInteger, ByVal bytes() As Byte)
        Dim port As MidiOut = Nothing
        If Not OutPorts.TryGetValue(handle, port) Then Exit Sub
        If bytes(0) = &HF0 Then
            port.SendBuffer(bytes)
        Else
            port.Send(CInt(bytes(0)) Or (CInt(bytes(1)) << 8) Or (CInt(bytes(2)) << 16))
        End If
    End Sub

End Class
