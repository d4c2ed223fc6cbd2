''' <summary>
''' Shared state for a firmware transfer: file bytes, read position, line offsets and counts, resend
''' backups, and the latest update response with its arrival flag.
''' </summary>
Friend Class FirmwareUpdate
    'Global variables
    Public Shared FileBytes() As Byte
    Public Shared FilePosition As Long
    Public Shared FilePosition_ResendBackup As Long
    Public Shared LineCountTotal As Integer
    Public Shared LinePositions() As Long
    Public Shared CurrentLine As Integer
    Public Shared CurrentLine_ResendBackup As Integer
    Public Shared ResponseContent() As Byte
    Public Shared ResponseReceived As Boolean
End Class
