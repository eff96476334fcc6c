' One class: the device stand-in's TCP port 1001 is shared by these tests.
Public Class SeedFwLoaderTests

    ''' <summary>
    ''' Tests that expect a load to go ahead pass this to Init; with Init(1), both loads answer 5.
    ''' </summary>
    Const Seed As Integer = 1688899943

    ' Encrypts an image as AESDecrypt decrypts it: model byte and maximum command length first.
    Private Shared Function Encrypt(ByVal MaxCmdLen As Byte, ByVal Image As Byte()) As Byte()
        ' The key is 32 bytes from PBKDF2 with SHA-1 over 2 iterations, which gives an AES-256
        ' key. It must match the loader's key, or the device receives different bytes.
        Dim Key As Byte() = Rfc2898DeriveBytes.Pbkdf2(StrReverse("FW_PASSWORD_PLACEHOLDER"),
            Text.Encoding.ASCII.GetBytes(StrReverse("FW_SALT_PLACEHOLDER")), 2, HashAlgorithmName.SHA1, 32)
        Using A As Aes = Aes.Create()
            A.Key = Key
            ' Byte 1 and MaxCmdLen precede the image, and CBC pads with PKCS7. For example, 680
            ' image bytes plus 2 make 682, which pads to 688.
            Return A.EncryptCbc({CByte(1), MaxCmdLen}.Concat(Image).ToArray(),
                Text.Encoding.ASCII.GetBytes(StrReverse("IV_PLACEHOLDER16")))
        End Using
    End Function

    Private Shared Function Start(ByVal Program As String, ByVal Args As String) As Process
        ' Redirecting stdout lets StartDevice read the device's first line.
        Dim Info As New ProcessStartInfo(Program, Args) With {.RedirectStandardOutput = True}
        Return Process.Start(Info)
    End Function

    ' Starts the device stand-in and waits until it listens or has its port open.
    Private Shared Function StartDevice(ByVal Args As String) As Process
        Dim Device As Process = Start("dotnet", Path.Combine(AppContext.BaseDirectory, "SeedDevice.dll") & " " & Args)
        ' The device prints one line once it listens or has its port open. Reading that line
        ' blocks until then, so the loader never connects too early.
        Device.StandardOutput.ReadLine()
        Return Device
    End Function

    Private Shared Function Image(ByVal Length As Integer) As Byte()
        Dim Bytes(Length - 1) As Byte
        ' The lengths used are multiples of 136, the data bytes the device takes from each
        ' 141-byte message.
        Random.Shared.NextBytes(Bytes)
        Return Bytes
    End Function

    <Fact>
    Public Sub LoadWithoutTheCheckedSeedAnswers5()
        Dim Loader As New SeedUtilsLibv2.SeedFwLoader
        Loader.Init(1)
        ' No device is started here, yet both loads answer 5.
        Assert.Equal(5, Loader.LoadSFU_TCP("fw.bin", "127.0.0.1"))
        Assert.Equal(5, Loader.LoadSFU_USB("fw.bin", "/tmp/ttySeedHost", 115200))
    End Sub

    <Fact>
    Public Sub TcpLoadOfSingleImageWithStxF5AndAnswersInTwoPieces()
        Dim Fw As String = Path.GetTempFileName(), Got As String = Path.GetTempFileName()
        Dim Img As Byte() = Image(136 * 5)
        ' A MaxCmdLen of 255 is above 140, so the device expects 141-byte messages: five for this
        ' image.
        File.WriteAllBytes(Fw, Encrypt(255, Img))
        Dim Loader As New SeedUtilsLibv2.SeedFwLoader
        Loader.Init(Seed)
        Loader.SetMsgStx(&HF5)

        ' The stx F5 matches SetMsgStx(&HF5), and split sends every answer as 6 then 7 bytes, 50
        ' ms apart.
        Using Device As Process = StartDevice(Got & " tcp 127.0.0.1 stx F5 split")
            Assert.Equal(0, Loader.LoadSFU_TCP(Fw, "127.0.0.1"))
            Device.WaitForExit()
        End Using
        Assert.Equal(Img, File.ReadAllBytes(Got))

        ' This device keeps the default stx F0, so it skips the loader's F5 messages and never
        ' answers; the load gives 1. Kill ends it because it never sees completion.
        Using Device As Process = StartDevice(Got & " tcp 127.0.0.1")
            Assert.Equal(1, Loader.LoadSFU_TCP(Fw, "127.0.0.1"))
            Device.Kill()
            Device.WaitForExit()
        End Using
    End Sub

    <Fact>
    Public Sub TcpConnectAfterAFailedWriteConnectsAgain()
        ' Port 0 lets the system pick a free port.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Dim Tcp As New SeedUtilsLibv2.SeedTCP
        Assert.Equal(0, Tcp.Connect("127.0.0.1", Port, 2000))
        ' The accepted client is closed at once, so the loader's connection ends from the far
        ' side.
        Listener.AcceptTcpClient().Close()
        ' Writes are repeated until WriteCommand reports a failure.
        While Tcp.WriteCommand(New Byte(12) {}) = 0
            Threading.Thread.Sleep(10)
        End While
        Assert.Equal(0, Tcp.Connect("127.0.0.1", Port, 2000))
        ' Pending shows that the second Connect really made a new connection.
        Assert.True(Listener.Pending())
        Listener.Stop()
    End Sub

    <Fact>
    Public Sub SerialLoadOfTwoImagesIn13ByteSubBlocks()
        Dim Fw As String = Path.GetTempFileName(), Got As String = Path.GetTempFileName()
        Dim Host As String = Fw & ".host", Dev As String = Fw & ".dev"
        Dim Img1 As Byte() = Image(136 * 3), Img2 As Byte() = Image(136 * 2)
        Dim Enc1 As Byte() = Encrypt(13, Img1), Enc2 As Byte() = Encrypt(13, Img2)
        ' The file holds 256 bytes of 0..255, then the two encrypted lengths as Int32, then both
        ' encrypted images in order.
        File.WriteAllBytes(Fw, Enumerable.Range(0, 256).Select(Function(b) CByte(b)) _
            .Concat(BitConverter.GetBytes(Enc1.Length)).Concat(BitConverter.GetBytes(Enc2.Length)) _
            .Concat(Enc1).Concat(Enc2).ToArray())

        ' socat links two raw pseudo-terminals, and the loop waits until both links exist.
        Using Socat As Process = Start("socat", $"pty,link={Host},raw,echo=0 pty,link={Dev},raw,echo=0")
            While Not (File.Exists(Host) And File.Exists(Dev))
                Threading.Thread.Sleep(50)
            End While
            ' With maxcmd 13 the device reads only 13-byte messages, matching the 13 that Encrypt
            ' put in both images.
            Using Device As Process = StartDevice(Got & " serial " & Dev & " maxcmd 13")
                Dim Loader As New SeedUtilsLibv2.SeedFwLoader
                Loader.Init(Seed)
                Assert.Equal(0, Loader.LoadSFU_USB(Fw, Host, 115200))
                Device.WaitForExit()
            End Using
            Socat.Kill()
        End Using
        ' The device must have written both images back to back.
        Assert.Equal(Img1.Concat(Img2), File.ReadAllBytes(Got))
    End Sub

    <Fact>
    Public Sub MissingFileGives1AndNoDeviceGives5()
        Dim Fw As String = Path.GetTempFileName()
        File.WriteAllBytes(Fw, Encrypt(255, Image(136 * 2)))
        Dim Loader As New SeedUtilsLibv2.SeedFwLoader
        Loader.Init(Seed)
        ' A missing file gives 1, and an existing file with no device listening gives 5.
        Assert.Equal(1, Loader.LoadSFU_TCP(Fw & ".missing", "127.0.0.1"))
        Assert.Equal(5, Loader.LoadSFU_TCP(Fw, "127.0.0.1"))
    End Sub

End Class
