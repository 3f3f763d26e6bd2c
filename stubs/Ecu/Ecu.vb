' Stand-in for the ECU (a device): its bootloader's side of the upload, over TCP on localhost.
' Ecu.exe <port> <image file> [flash size in pages]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module Ecu
    Const PAGES As Integer = 508
    Dim cksum As Integer = 108
    Dim stream As NetworkStream

    'Undoes the XOR chain of the next byte.
    Function NextByte() As Integer
        Dim b As Integer = stream.ReadByte()
        If b = -1 Then Throw New IOException("Uploader gone.")
        NextByte = b Xor cksum
        cksum = b
    End Function

    Sub Main(ByVal args() As String)
        Dim flashPages As Integer = If(args.Length > 2, CInt(args(2)), PAGES)
        Dim image(PAGES * 256 - 1) As Byte
        Dim data(255) As Byte
        Dim page, sum, j As Integer
        For j = 0 To image.Length - 1
            image(j) = 255
        Next

        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("ECU listening on port " & args(0))
        Dim client As TcpClient = listener.AcceptTcpClient()
        listener.Stop()
        client.NoDelay = True
        stream = client.GetStream()

        stream.WriteByte(0) 'The restarted bootloader.
        Console.WriteLine("Programming key " & Chr(NextByte()))
        stream.WriteByte(Asc("!"))
        Do
            page = 256 * NextByte()
            page = page + NextByte()
            If page = 65535 Then Exit Do
            sum = 0
            For j = 0 To 255
                data(j) = NextByte()
                sum = sum + data(j)
            Next
            If NextByte() <> sum Mod 256 OrElse page >= flashPages Then
                Console.WriteLine("Page " & page & " refused")
                stream.WriteByte(Asc("@"))
            Else
                Array.Copy(data, 0, image, 256 * page, 256)
                Console.WriteLine("Page " & page & " stored")
                stream.WriteByte(Asc("!"))
            End If
        Loop
        client.Close()
        File.WriteAllBytes(args(1), image)
        Console.WriteLine("Image written to " & args(1))
    End Sub
End Module
