''' <summary>
''' Stores the command-line firmware path and port number, plus the serial port and text shared with
''' the form.
''' </summary>
Module Module1
    Public filename As String
    Public comportnum As Integer
    Public m_CommPort As New Rs232
    Public t As Threading.Thread
    Public m_ModemPort As Integer
    Public s As String

    Sub Main(ByVal args() As String)
        filename = args(0)
        comportnum = args(1)
        Application.Run(New FirmwareUpdate)
    End Sub
End Module
