Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports AVRUploader
Imports Xunit

Public Class UploadTest
    'Pages 0 and 1, then page 256 through an extended segment record.
    Const HEX As String = ":0400000001020304F2" & vbCrLf & ":02010000AABB98" & vbCrLf & ":020000021000EC" & vbCrLf &
                          ":03001000556677BB" & vbCrLf & ":00000001FF" & vbCrLf

    <Fact>
    Public Sub UploadsEachPageToTheEcu()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Dim firmware As String = Path.Combine(dir, "firmware.enc")
        Dim image As String = Path.Combine(dir, "image.bin")
        Dim des As New DESCryptoServiceProvider()
        des.Key = Encoding.ASCII.GetBytes("CHANGEME")
        des.IV = des.Key
        Dim plain As Byte() = Encoding.ASCII.GetBytes(HEX)
        File.WriteAllBytes(firmware, des.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length))

        Dim expected(508 * 256 - 1) As Byte
        For i As Integer = 0 To expected.Length - 1
            expected(i) = 255
        Next
        Array.Copy(New Byte() {1, 2, 3, 4}, 0, expected, 0, 4)
        Array.Copy(New Byte() {&HAA, &HBB}, 0, expected, &H100, 2)
        Array.Copy(New Byte() {&H55, &H66, &H77}, 0, expected, &H10010, 3)

        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ecu.exe") & """ 5005 """ & image & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using ecu As Process = Process.Start(info)
            ecu.StandardOutput.ReadLine() 'Listening.
            Module1.Main({firmware, "5005"})
            Assert.True(ecu.WaitForExit(10000))
        End Using
        Assert.Equal(expected, File.ReadAllBytes(image))
    End Sub
End Class
