Imports System.IO
Imports System.Threading
Imports System.Text
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

''' <summary>
''' Form that decrypts a hex firmware file, loads it into a 128 KB image on a background thread, and
''' sends each page that is not blank over a serial port, updating its own controls through
''' BeginInvoke.
''' </summary>
Public Class FirmwareUpdate

    Private m_IsModemFound As Boolean = False
    Dim sr As StreamReader
    ''' <summary>
    ''' Folder of the running executable, including the trailing backslash.
    ''' </summary>
    Dim path As String = Mid(Application.ExecutablePath, 1, InStrRev(Application.ExecutablePath, "\"))
    Dim hexReader As StreamReader
    ''' <summary>
    ''' datapagestot is the number of pages to send and datapagesctr the number sent so far; the
    ''' worker thread writes both and progbar reads them.
    ''' </summary>
    Dim datapagestot As Integer = 0
    Dim datapagesctr As Integer = 0
    Public Declare Sub ZeroMemory Lib "kernel32.dll" Alias "ZeroMemory" (ByVal addr As IntPtr, ByVal size As Int32)

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Decrypts the file named by filename into the shared string s, then runs startupgrade on a
    ''' background thread so the form stays responsive. If decryption fails, s is Nothing, and the
    ''' later call to GetBytes throws, which closes the form with "Could not read firmware file."
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'And clear memory so that it is not stored in readable form in page file, as sometimes happens when application is closed.
        Dim mem_clear1, mem_clear_2 As GCHandle
        Dim key As String = New String("CHANGEME".ToCharArray())
        ' The key string is pinned so ZeroMemory can overwrite its characters in place; the length
        ' is doubled because .NET strings hold two bytes per char.
        mem_clear1 = GCHandle.Alloc(key, GCHandleType.Pinned)
        Try
            s = DecryptFile(filename, key)
        Catch
            s = Nothing 'Shown as a firmware file that cannot be read.
        End Try

        mem_clear_2 = GCHandle.Alloc(s, GCHandleType.Pinned)
        ZeroMemory(mem_clear1.AddrOfPinnedObject, key.Length * 2)
        mem_clear1.Free()
        ' A background thread does not keep the process alive once the form closes.
        t = New Threading.Thread(AddressOf startupgrade)
        t.IsBackground = True
        t.Start()


    End Sub

    ''' <summary>
    ''' Opens the port at 38400 baud, 8N1, fills memdata from the Intel HEX text and waits for a
    ''' byte from the device. It then sends the start key, every page that holds data, and two
    ''' closing 0xFF bytes. Each sent byte is the plain byte XOR cksum, and cksum then becomes that
    ''' sent byte; with seed 108, key 63 goes out as 83.
    ''' </summary>
    Private Sub startupgrade()
        Dim i, j, k, datalength As Integer
        Dim offset As Integer
        Dim abort As Boolean
        Dim str As String
        Dim memdata(131072) As Byte
        Dim buffer() As Byte
        Dim checksum As Integer
        Dim cksum As Integer
        Dim b1 As Char
        Dim break As Boolean = False

        m_ModemPort = comportnum

        'Open the modem port
        Try
            ' Ends any earlier session; errors are ignored because the port may not be open.
            m_CommPort.ClearInputBuffer()
            m_CommPort.Close()
        Catch ex As Exception
        End Try
        Try


            m_CommPort.Open(m_ModemPort, _
                            38400, _
                            8, _
                            Rs232.DataParity.Parity_None, _
                            Rs232.DataStopBit.StopBit_1, _
                            4096)

        Catch ex As Exception
            MsgBox("Could not open COM port.")
            Me.BeginInvoke(New MethodInvoker(AddressOf Close))
            Exit Sub
        End Try
        Try
            'Erase any data previously in memory
            For datalength = 0 To 131072
                memdata(datalength) = 255
            Next
            'Read data from file-s, place it in memory array.
            hexReader = New StreamReader(New MemoryStream(New ASCIIEncoding().GetBytes(s)))
            Do While hexReader.Peek <> -1
                str = hexReader.ReadLine
                ' Mid is 1-based, so characters 8-9 of ":LLAAAATT..." are the record type. Type 02
                ' sets a segment base of segment*16, so segment 1000h gives 65536.
                j = Val("&h" & Mid(str, 8, 2))
                If j = 2 Then
                    offset = 16 * (256 * Val("&h" & Mid(str, 10, 2)) + Val("&h" & Mid(str, 12, 2)))
                ElseIf j = 0 Then
                    ' Type 00 records give the length at characters 2-3 and the address at
                    ' characters 4-7, and data starts at character 10. For example,
                    ' ":0400100001020304F2" stores 4 bytes at offset+16..19. Other record types
                    ' are skipped.
                    datalength = Val("&h" & Mid(str, 2, 2))
                    k = offset + (256 * Val("&h" & Mid(str, 4, 2)) + Val("&h" & Mid(str, 6, 2)))
                    For i = 1 To datalength
                        memdata(k) = Val("&h" & Mid(str, 8 + 2 * i, 2))
                        k = k + 1
                    Next
                End If
            Loop
            Try : hexReader.Close() : Catch ex As Exception : End Try

        Catch ex As Exception
            MsgBox("Could not read firmware file.")
            Me.BeginInvoke(New MethodInvoker(AddressOf Close))
            Exit Sub
        End Try
        Dim prgKey As Integer
        abort = True

        Try
            prgKey = 63  'KEY_prg ("?")
            cksum = 108
            ' Polls every 10 ms until the device sends any byte; that byte's value is not
            ' examined.
            Do
                If break Then
                    break = False
                    Exit Do
                End If
                Try
                    If m_CommPort.Read(1) <> -1 Then
                        b1 = Chr(m_CommPort.InputStream(0))
                        Exit Do
                    End If
                Catch
                End Try
                System.Threading.Thread.Sleep(10)
            Loop
            Me.BeginInvoke(New MethodInvoker(AddressOf Uploading))
            If break = True Then
                Throw New System.Exception

            End If

            ' A one-byte buffer is reused for every write.
            ReDim buffer(0)
            buffer(0) = prgKey Xor cksum
            cksum = prgKey Xor cksum
            Try
                m_CommPort.Write(buffer)
            Catch ex As Exception
            End Try
            ' Read waits at most one second for the device's reply to the key.
            m_CommPort.Timeout = 1000
            If m_CommPort.Read(1) <> -1 Then
                b1 = Chr(m_CommPort.InputStream(0))
            End If
            Me.BeginInvoke(New MethodInvoker(AddressOf ConECU))
            datapagestot = 0
            datapagesctr = 0
            ' This first pass only counts the pages that hold a byte other than 0xFF, to get the
            ' progress total. Pages 0-507 cover 130048 bytes, so image bytes above that are never
            ' sent.
            For i = 0 To 507  'ROM size limited to fixed value of 508 pages of 256 bytes.
                break = False
                For j = 0 To 255
                    If memdata(256 * i + j) <> 255 Then break = True
                Next
                If break Then datapagestot = datapagestot + 1
            Next

            abort = False
            For i = 0 To 507  'ROM size limited to fixed value of 508 pages of 256 bytes.
                break = False
                For j = 0 To 255
                    If memdata(256 * i + j) <> 255 Then break = True
                Next

                If break Then

                    ' Each page is sent as its page number (high byte, then low byte), 256 data
                    ' bytes, and the plain data sum mod 256, all through the XOR chain. Page 300
                    ' sends 1 and then 44.
                    datapagesctr = datapagesctr + 1
                    buffer(0) = (i \ 256) Xor cksum
                    cksum = (i \ 256) Xor cksum
                    m_CommPort.Write(buffer)
                    buffer(0) = (i Mod 256) Xor cksum
                    cksum = (i Mod 256) Xor cksum
                    m_CommPort.Write(buffer)
                    checksum = 0
                    For j = 0 To 255
                        checksum = checksum + memdata(256 * i + j)
                        buffer(0) = memdata(256 * i + j) Xor cksum
                        cksum = memdata(256 * i + j) Xor cksum
                        m_CommPort.Write(buffer)
                    Next

                    checksum = checksum Mod 256
                    buffer(0) = checksum Xor cksum
                    cksum = checksum Xor cksum
                    m_CommPort.Write(buffer)
                    ' A reply of "@" or a read exception stops the loop and leaves abort True, so
                    ' DoneECU is not shown. If Read returns -1, b1 keeps its earlier value.
                    Try
                        If m_CommPort.Read(1) <> -1 Then
                            b1 = Chr(m_CommPort.InputStream(0))
                        End If
                    Catch
                        b1 = "@"
                    End Try
                    If b1 = "@" Then
                        MsgBox("Upload failed - please try again.")
                        abort = True
                        Exit For
                    End If
                End If
                ' Runs for every page index, including skipped pages, but the bar only grows when
                ' datapagesctr rises.
                Me.BeginInvoke(New MethodInvoker(AddressOf progbar))
            Next
            ' Two 0xFF bytes end the transfer; they are sent even after a rejected page.
            buffer(0) = 255 Xor cksum
            cksum = 255 Xor cksum

            m_CommPort.Write(buffer)
            buffer(0) = 255 Xor cksum
            cksum = 255 Xor cksum

            m_CommPort.Write(buffer)
            If abort = False Then
                Me.BeginInvoke(New MethodInvoker(AddressOf DoneECU))
            End If
            System.Threading.Thread.Sleep(500)

            ' Overwrites the image with 0xFF before the port is closed.
            For datalength = 0 To 131072
                memdata(datalength) = 255
            Next
        Catch
        End Try
        Try
            m_CommPort.Close()
        Catch
        End Try
        ' Close must run on the UI thread, so it is posted through BeginInvoke; this happens
        ' whether or not the upload succeeded.
        Me.BeginInvoke(New MethodInvoker(AddressOf Close))
    End Sub

    Private Sub ConECU()
        Me.CheckBox1.Checked = True

    End Sub

    Private Sub DoneECU()
        Me.CheckBox3.Checked = True

    End Sub

    Private Sub progbar()
        If datapagestot > 0 Then
            ' Scales the bar to 200 pixels; 3 of 12 pages gives (3/12)*200 = 50.
            Me.Panel2.Width = (datapagesctr / datapagestot) * 200
        End If
    End Sub


    Private Sub Uploading()
        Me.Label2.Text = "Uploading data..."
    End Sub

    ''' <summary>
    ''' Uses the key's ASCII bytes as both the DES key and the IV. DES needs 8 bytes, so any other
    ''' key length makes the Key setter throw. Returns the whole decrypted file as one string, typed
    ''' as Object.
    ''' </summary>
    Private Function DecryptFile(ByVal sInputFilename As String, ByVal sKey As String)
        Dim des As New DESCryptoServiceProvider()
        des.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(sKey)
        des.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(sKey)

        Using fsInput As New System.IO.FileStream(sInputFilename, FileMode.Open, FileAccess.Read)
            Dim decryptor As ICryptoTransform = des.CreateDecryptor()
            Dim csDecrypt As New CryptoStream(fsInput, decryptor, CryptoStreamMode.Read)
            Return New System.IO.StreamReader(csDecrypt).ReadToEnd
        End Using

    End Function

End Class
