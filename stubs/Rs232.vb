' Stand-in for the serial port class Rs232 (outside code, not in the project's files).
' It carries the bytes over TCP instead of a serial line: port N is TCP port N on localhost.
' The baud rate, data bits, parity, stop bit and buffer size mean nothing there.
Imports System.Net.Sockets

Public Class Rs232
    Public Enum DataParity
        Parity_None
    End Enum

    Public Enum DataStopBit
        StopBit_1
    End Enum

    Public InputStream() As Byte
    'Milliseconds a read waits before it throws.
    Public Timeout As Integer = 100
    Private m_Client As TcpClient

    Public Sub Open(ByVal port As Integer, ByVal baudRate As Integer, ByVal dataBits As Integer, _
                    ByVal parity As DataParity, ByVal stopBit As DataStopBit, ByVal bufferSize As Integer)
        m_Client = New TcpClient("127.0.0.1", port)
        m_Client.NoDelay = True
    End Sub

    Public Sub Close()
        m_Client.Close()
    End Sub

    Public Sub ClearInputBuffer()
        Dim stream As NetworkStream = m_Client.GetStream()
        Do While stream.DataAvailable
            stream.ReadByte()
        Loop
    End Sub

    Public Sub Write(ByVal buffer() As Byte)
        m_Client.GetStream().Write(buffer, 0, buffer.Length)
    End Sub

    'Reads count bytes into InputStream and returns the count read.
    Public Function Read(ByVal count As Integer) As Integer
        Dim stream As NetworkStream = m_Client.GetStream()
        Dim n, got As Integer
        ReDim InputStream(count - 1)
        stream.ReadTimeout = Timeout
        Do While got < count
            n = stream.Read(InputStream, got, count - got)
            If n = 0 Then Throw New IO.IOException("Port closed.")
            got = got + n
        Loop
        Return got
    End Function
End Class
