Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports AVRUploader
Imports Xunit

Public Class UploadTest
    'Pages 0 and 1, then page 256 through an extended segment record.
    Const HEX As String = ":0400000001020304F2" & vbCrLf & ":02010000AABB98" & vbCrLf & ":020000021000EC" & vbCrLf &
                          ":03001000556677BB" & vbCrLf & ":00000001FF" & vbCrLf
    Shared ReadOnly Key As Byte() = Encoding.ASCII.GetBytes("CHANGEME") 'Taken before any upload runs.
    Shared port As Integer = 5004
    ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    'Writes hex as a firmware file, encrypted as the program reads it.
    Function Firmware(ByVal hex As String) As String
        Dim file As String = Path.Combine(dir, Path.GetRandomFileName())
        Dim des As New DESCryptoServiceProvider()
        des.Key = Key
        des.IV = Key
        Dim plain As Byte() = Encoding.ASCII.GetBytes(hex)
        Directory.CreateDirectory(dir)
        IO.File.WriteAllBytes(file, des.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length))
        Return file
    End Function

    'Runs the program against the ECU stand-in and answers each message box that it shows.
    'Returns the ECU's flash image, or Nothing when the ECU got no whole upload.
    Function Upload(ByVal firmwareFile As String, ByRef messages As Integer) As Byte()
        port = port + 1
        Dim image As String = Path.Combine(dir, "image" & port & ".bin")
        Dim answered As New List(Of Form)
        Dim running As Boolean = True
        Dim answerer As New Thread(Sub()
                                       Do While running
                                           Try
                                               For Each f As Form In Application.OpenForms
                                                   If Not TypeOf f Is FirmwareUpdate AndAlso Not answered.Contains(f) Then
                                                       f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
                                                       answered.Add(f)
                                                   End If
                                               Next
                                           Catch ex As InvalidOperationException 'A form opened or closed meanwhile.
                                           End Try
                                           Thread.Sleep(100)
                                       Loop
                                   End Sub)
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ecu.exe") & """ " & port & " """ & image & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using ecu As Process = Process.Start(info)
            ecu.StandardOutput.ReadLine() 'Listening.
            answerer.Start()
            Module1.Main({firmwareFile, port})
            running = False
            answerer.Join()
            If Not ecu.WaitForExit(2000) Then ecu.Kill()
        End Using
        messages = answered.Count
        Return If(IO.File.Exists(image), IO.File.ReadAllBytes(image), Nothing)
    End Function

    <Fact>
    Public Sub UploadsEachPageToTheEcu()
        Dim messages As Integer
        Dim expected(508 * 256 - 1) As Byte
        For i As Integer = 0 To expected.Length - 1
            expected(i) = 255
        Next
        Array.Copy(New Byte() {1, 2, 3, 4}, 0, expected, 0, 4)
        Array.Copy(New Byte() {&HAA, &HBB}, 0, expected, &H100, 2)
        Array.Copy(New Byte() {&H55, &H66, &H77}, 0, expected, &H10010, 3)
        Assert.Equal(expected, Upload(Firmware(HEX), messages))
        Assert.Equal(0, messages)

        'A second upload in the same process still decrypts its own file.
        Array.Copy(New Byte() {255, 255, 255, 255}, 0, expected, 0, 4)
        Array.Copy(New Byte() {255, 255, 255}, 0, expected, &H10010, 3)
        Assert.Equal(expected, Upload(Firmware(":02010000AABB98" & vbCrLf), messages))
        Assert.Equal(0, messages)

        'One that cannot be read: a message, and no upload of the last file read.
        Assert.Null(Upload(Path.Combine(dir, "missing"), messages))
        Assert.Equal(1, messages)
    End Sub

    'Its second byte, at 0x20001, is past the program's memory.
    <Fact>
    Public Sub ShowsAByteThatIsPastMemory()
        Dim messages As Integer
        Assert.Null(Upload(Firmware(":0400000001020304F2" & vbCrLf & ":020000022000DC" & vbCrLf & ":0200000011227B" & vbCrLf), messages))
        Assert.Equal(1, messages)
    End Sub
End Class
