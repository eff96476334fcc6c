Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices

Imports System.Security.Cryptography

''' <summary>
''' Uploads a firmware file to a device over a serial port or TCP and reports each stage through
''' FwLoadProgress and an integer result code. The flow is to decrypt the image, connect, probe,
''' send the update request (reconnecting once if the device drops), stream 136-byte blocks, then
''' send a completion frame. The class is exposed to COM with events from SeedFwLoaderEvents and no
''' generated class interface.
''' </summary>
<ComSourceInterfaces(GetType(SeedFwLoaderEvents))> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class SeedFwLoader
    Implements _SeedFwLoader

    ''' <summary>
    ''' There is one transport object of each kind, kept for the loader's lifetime. Both Load
    ''' methods call Disconnect before Connect, so a connection left open by an earlier call is
    ''' dropped before reuse.
    ''' </summary>
    Dim TCP As New SeedTCP
    Dim USB As New SeedSerial

    ''' <summary>
    ''' This is a scratch buffer shared by both Load methods. On the single-image path it holds the
    ''' decrypted image. On the two-segment path it holds each cipher segment in turn before that
    ''' segment is decrypted.
    ''' </summary>
    Dim ProgramData() As Byte
    ''' <summary>
    ''' AESDecrypt sets this from the first decrypted byte, and every frame carries it in byte 1.
    ''' Any frame built before a decrypt therefore carries a stale or zero value.
    ''' </summary>
    Dim ID_M As Byte
    ''' <summary>
    ''' AESDecrypt sets this from the second decrypted byte. SendProgramDataBlock sends one 141-byte
    ''' frame per block when it exceeds 140, and 13-byte chunk frames otherwise.
    ''' </summary>
    Dim MaxCmdLen As Byte

    ''' <summary>
    ''' While this stays 0, both Load methods return 5 at once without raising FwLoadProgress.
    ''' </summary>
    Dim _Seed As Integer = 0

    Private Const USB_CONNECTION = 0
    Private Const TCP_CONNECTION = 1

    ''' <summary>
    ''' This is the start byte written into byte 0 of every frame. It defaults to &amp;HF0, and
    ''' SetMsgStx can change it for frames built later.
    ''' </summary>
    Dim _Stx As Byte = &HF0

    ''' <summary>
    ''' On progress, ErrorCode is 0 with a status text and a percentage. On failure it carries the
    ''' same nonzero code the Load method returns, with an empty status and 0 progress.
    ''' </summary>
    Public Event FwLoadProgress(ByVal ErrorCode As Integer, ByVal Status As String, ByVal Progress As Integer)

    ''' <summary>
    ''' The seed is stored only when it equals the one accepted constant. A wrong value leaves any
    ''' earlier stored seed in place, and the function returns 0 in both cases.
    ''' </summary>
    Public Function Init(ByVal Seed As Integer) As Integer Implements _SeedFwLoader.Init
        'Secret use only
        If Seed = 1688899943 Then
            _Seed = Seed
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Serial variant. The result is 0 on success. Other codes: 1 for a file, decrypt or probe
    ''' failure; 5 for no seed or no connection; 6 for a failed second request, transfer I/O or
    ''' completion write; 7 for a checksum mismatch; 8 when the device refuses the request. Any
    ''' other nonzero value is a status byte returned by the device.
    ''' </summary>
    Public Function LoadSFU_USB(ByVal FwFile As String, ByVal Port As String, ByVal Baudrate As Integer) As Integer Implements _SeedFwLoader.LoadSFU_USB

        Dim i As Integer = 0
        Dim Bin() As Byte
        Dim IsEncrypted As Boolean

        Dim ECode_SendFwUpdateRequest As Integer
        Dim ECode_SendProgramDataBlock As Integer

        Dim EncryptedFWLength As UInteger
        Dim EncryptedFWLaptopLength As UInteger

        If _Seed = 0 Then
            Return 5
        End If

        Try
            Bin = File.ReadAllBytes(FwFile)
        Catch ex As Exception
            RaiseEvent FwLoadProgress(1, "", 0)
            Return 1
        End Try

        IsEncrypted = True

        ' The file counts as the two-segment container only when its first 256 bytes are exactly
        ' 0, 1, 2, ... 255. A file shorter than 256 bytes never matches, because the length test
        ' short-circuits before indexing.
        For j As Integer = 0 To 255
            If j >= Bin.Length OrElse Bin(j) <> j Then
                IsEncrypted = False
            End If
        Next

        If IsEncrypted = False Then

            'Firmware is not encrypted
            Try
                ' The whole file is decrypted as one image. The decrypt must run before
                ' connecting, because it sets ID_M and MaxCmdLen, which the probe and request
                ' frames use.
                ProgramData = AESDecrypt(File.ReadAllBytes(FwFile), "FW_PASSWORD_PLACEHOLDER", "FW_SALT_PLACEHOLDER")
            Catch ex As Exception
                RaiseEvent FwLoadProgress(1, "", 0)
                Return 1
            End Try

            'Connection   
            RaiseEvent FwLoadProgress(0, "Connecting device ...", 0)
            ' Disconnecting first means Connect starts from a closed port, even after an earlier
            ' call returned early on an error path.
            USB.Disconnect()
            If USB.Connect(Port, Baudrate) > 0 Then
                RaiseEvent FwLoadProgress(5, "", 0)
                Return 5
            End If

            ' The probe succeeds once a write and a response read both complete. The response
            ' content is not inspected.
            ECode_SendFwUpdateRequest = SendDummyCommand(USB_CONNECTION)

            If ECode_SendFwUpdateRequest > 0 Then
                RaiseEvent FwLoadProgress(1, "", 0)
                Return 1
            End If

            ' There are three outcomes here. A positive value means the request got no reply and
            ' triggers a reconnect, a negative value means the device refused, and 0 lets the
            ' transfer start.
            ECode_SendFwUpdateRequest = SendFwUpdateRequest(USB_CONNECTION)

            If ECode_SendFwUpdateRequest > 0 Then
                USB.Disconnect()
                RaiseEvent FwLoadProgress(0, "Device reboot ...", 0)
                ' The code waits 4 s for the device to come back. It then makes up to 11 connect
                ' attempts 300 ms apart before giving up with 5.
                Thread.Sleep(4000)

                Do
                    If USB.Connect(Port, Baudrate) = 0 Then
                        Exit Do
                    End If
                    Thread.Sleep(300)
                    i = i + 1
                    If i > 10 Then
                        RaiseEvent FwLoadProgress(5, "", 0)
                        Return 5
                    End If
                Loop

                ECode_SendFwUpdateRequest = SendDummyCommand(USB_CONNECTION)

                If ECode_SendFwUpdateRequest > 0 Then
                    RaiseEvent FwLoadProgress(1, "", 0)
                    Return 1
                End If

                ' This repeats the probe and request once on the new connection. A missing reply
                ' here is final and maps to 6. A refusal in this second round is not checked, and
                ' the transfer proceeds.
                ECode_SendFwUpdateRequest = SendFwUpdateRequest(USB_CONNECTION)

                If ECode_SendFwUpdateRequest > 0 Then
                    RaiseEvent FwLoadProgress(6, "", 0)
                    Return 6
                End If

            ElseIf ECode_SendFwUpdateRequest < 0 Then
                ' A refusal means response byte 11 was 1, which SendFwUpdateRequest reports as -1.
                RaiseEvent FwLoadProgress(8, "", 0)
                Return 8
            End If

            'Send firmware image
            RaiseEvent FwLoadProgress(0, "Start loading ...", 0)
            ' The upper bound keeps each 136-byte block inside the array. For a 1360-byte image,
            ' offsets 0, 136, ... 1224 are sent as 10 blocks. The reported percentage at offset
            ' 136 is 136 / 1360 * 100 = 10.
            For j As Integer = 0 To ProgramData.Length - 136 Step 136
                ECode_SendProgramDataBlock = SendProgramDataBlock(USB_CONNECTION, ProgramData, j)
                If ECode_SendProgramDataBlock = 0 Then
                    RaiseEvent FwLoadProgress(0, "Writing firmware ...", j / ProgramData.Length * 100)
                Else
                    RaiseEvent FwLoadProgress(ECode_SendProgramDataBlock, "", 0)
                    Return ECode_SendProgramDataBlock
                End If
            Next
        Else
            'Firmware is encrypted
            EncryptedFWLaptopLength = System.BitConverter.ToUInt32(Bin, &H100)
            EncryptedFWLength = System.BitConverter.ToUInt32(Bin, &H104)

            ' The first segment starts right after the header at &H108. ReDim takes an upper
            ' bound, hence the length minus 1.
            ReDim ProgramData(EncryptedFWLaptopLength - 1)
            For j As Integer = 0 To ProgramData.Length - 1
                ProgramData(j) = Bin(j + &H108)
            Next

            Dim PlainTextBytesLaptop As Byte()
            Try
                ' This decrypt also sets ID_M and MaxCmdLen. The second decrypt below overwrites
                ' both, so the header of the second segment decides the frame format for both
                ' segments.
                PlainTextBytesLaptop = AESDecrypt(ProgramData, "FW_PASSWORD_PLACEHOLDER", "FW_SALT_PLACEHOLDER")
            Catch ex As Exception
                RaiseEvent FwLoadProgress(1, "", 0)
                Return 1
            End Try

            ' The second segment follows the first directly. With a first length of &H1000, it
            ' starts at &H1108.
            ReDim ProgramData(EncryptedFWLength - 1)
            For j As Integer = 0 To ProgramData.Length - 1
                ProgramData(j) = Bin(j + &H108 + EncryptedFWLaptopLength)
            Next

            Dim PlainTextBytes As Byte()
            Try
                PlainTextBytes = AESDecrypt(ProgramData, "FW_PASSWORD_PLACEHOLDER", "FW_SALT_PLACEHOLDER")
            Catch ex As Exception
                RaiseEvent FwLoadProgress(1, "", 0)
                Return 1
            End Try

            'Connection   
            RaiseEvent FwLoadProgress(0, "Connecting device ...", 0)
            USB.Disconnect()
            If USB.Connect(Port, Baudrate) > 0 Then
                RaiseEvent FwLoadProgress(5, "", 0)
                Return 5
            End If

            ECode_SendFwUpdateRequest = SendDummyCommand(USB_CONNECTION)

            If ECode_SendFwUpdateRequest > 0 Then
                RaiseEvent FwLoadProgress(1, "", 0)
                Return 1
            End If

            ECode_SendFwUpdateRequest = SendFwUpdateRequest(USB_CONNECTION)

            If ECode_SendFwUpdateRequest > 0 Then
                USB.Disconnect()
                RaiseEvent FwLoadProgress(0, "Device reboot ...", 0)
                Thread.Sleep(4000)

                Do
                    If USB.Connect(Port, Baudrate) = 0 Then
                        Exit Do
                    End If
                    Thread.Sleep(300)
                    i = i + 1
                    If i > 10 Then
                        RaiseEvent FwLoadProgress(5, "", 0)
                        Return 5
                    End If
                Loop

                ECode_SendFwUpdateRequest = SendDummyCommand(USB_CONNECTION)

                If ECode_SendFwUpdateRequest > 0 Then
                    RaiseEvent FwLoadProgress(1, "", 0)
                    Return 1
                End If

                ECode_SendFwUpdateRequest = SendFwUpdateRequest(USB_CONNECTION)

                If ECode_SendFwUpdateRequest > 0 Then
                    RaiseEvent FwLoadProgress(6, "", 0)
                    Return 6
                End If

            ElseIf ECode_SendFwUpdateRequest < 0 Then
                RaiseEvent FwLoadProgress(8, "", 0)
                Return 8
            End If

            'Send firmware image
            RaiseEvent FwLoadProgress(0, "Start loading ...", 0)
            ' Progress for both segments is measured against the sum of the two cipher lengths.
            ' With both at 13600, offset 6800 of the first segment reports 25.
            For j As Integer = 0 To PlainTextBytesLaptop.Length - 136 Step 136
                ECode_SendProgramDataBlock = SendProgramDataBlock(USB_CONNECTION, PlainTextBytesLaptop, j)
                If ECode_SendProgramDataBlock = 0 Then
                    RaiseEvent FwLoadProgress(0, "Writing firmware ...", j / (EncryptedFWLaptopLength + EncryptedFWLength) * 100)
                Else
                    RaiseEvent FwLoadProgress(ECode_SendProgramDataBlock, "", 0)
                    Return ECode_SendProgramDataBlock
                End If
            Next

            ' This frame marks the boundary between the two segments. Its result is not checked,
            ' so a failed write here does not stop the load.
            SendFwUpdateHalfCompletion(USB_CONNECTION)

            For j As Integer = 0 To PlainTextBytes.Length - 136 Step 136
                ECode_SendProgramDataBlock = SendProgramDataBlock(USB_CONNECTION, PlainTextBytes, j)
                If ECode_SendProgramDataBlock = 0 Then
                    ' The first cipher length is added to the offset so the percentage keeps
                    ' rising. With both lengths at 13600, offset 0 of this segment reports 50.
                    RaiseEvent FwLoadProgress(0, "Writing firmware ...", (j + EncryptedFWLaptopLength) / (EncryptedFWLaptopLength + EncryptedFWLength) * 100)
                Else
                    RaiseEvent FwLoadProgress(ECode_SendProgramDataBlock, "", 0)
                    Return ECode_SendProgramDataBlock
                End If
            Next

        End If

        ' Completion is write-only, so only a transport write failure yields 6. The device sends
        ' no confirmation that is checked here.
        If SendFwUpdateCompletion(USB_CONNECTION) > 0 Then
            RaiseEvent FwLoadProgress(6, "", 0)
            Return 6
        End If

        RaiseEvent FwLoadProgress(0, "Firmware successfully loaded", 100)

        USB.Disconnect()
        Return 0
    End Function

    ''' <summary>
    ''' TCP variant with the same flow and result codes as LoadSFU_USB. It connects to port 1001,
    ''' passing 2000 as Connect's third argument. It waits 7 s after a dropped request and allows up
    ''' to 31 reconnect attempts.
    ''' </summary>
    Public Function LoadSFU_TCP(ByVal FwFile As String, ByVal IPAddress As String) As Integer Implements _SeedFwLoader.LoadSFU_TCP

        Dim i As Integer = 0
        Dim Bin() As Byte
        Dim IsEncrypted As Boolean

        Dim ECode_SendFwUpdateRequest As Integer
        Dim ECode_SendProgramDataBlock As Integer

        Dim EncryptedFWLength As UInteger
        Dim EncryptedFWLaptopLength As UInteger

        If _Seed = 0 Then
            Return 5
        End If

        Try
            Bin = File.ReadAllBytes(FwFile)
        Catch ex As Exception
            RaiseEvent FwLoadProgress(1, "", 0)
            Return 1
        End Try

        IsEncrypted = True

        For j As Integer = 0 To 255
            If j >= Bin.Length OrElse Bin(j) <> j Then
                IsEncrypted = False
            End If
        Next

        If IsEncrypted = False Then

            'Firmware is not encrypted
            Try
                ProgramData = AESDecrypt(File.ReadAllBytes(FwFile), "FW_PASSWORD_PLACEHOLDER", "FW_SALT_PLACEHOLDER")
            Catch ex As Exception
                RaiseEvent FwLoadProgress(1, "", 0)
                Return 1
            End Try

            'Connection   
            RaiseEvent FwLoadProgress(0, "Connecting device ...", 0)
            TCP.Disconnect()
            If TCP.Connect(IPAddress, 1001, 2000) > 0 Then
                RaiseEvent FwLoadProgress(5, "", 0)
                Return 5
            End If

            ECode_SendFwUpdateRequest = SendDummyCommand(TCP_CONNECTION)

            If ECode_SendFwUpdateRequest > 0 Then
                RaiseEvent FwLoadProgress(1, "", 0)
                Return 1
            End If

            ECode_SendFwUpdateRequest = SendFwUpdateRequest(TCP_CONNECTION)

            If ECode_SendFwUpdateRequest > 0 Then
                TCP.Disconnect()
                RaiseEvent FwLoadProgress(0, "Device reboot ...", 0)

                Thread.Sleep(7000)

                ' There is no sleep between attempts. Each retry is paced only by how long Connect
                ' takes to fail.
                Do
                    If TCP.Connect(IPAddress, 1001, 2000) = 0 Then
                        Exit Do
                    End If
                    i = i + 1
                    If i > 30 Then
                        RaiseEvent FwLoadProgress(5, "", 0)
                        Return 5
                    End If
                Loop

                ECode_SendFwUpdateRequest = SendDummyCommand(TCP_CONNECTION)

                If ECode_SendFwUpdateRequest > 0 Then
                    RaiseEvent FwLoadProgress(1, "", 0)
                    Return 1
                End If

                ECode_SendFwUpdateRequest = SendFwUpdateRequest(TCP_CONNECTION)

                If ECode_SendFwUpdateRequest > 0 Then
                    RaiseEvent FwLoadProgress(6, "", 0)
                    Return 6
                End If

            ElseIf ECode_SendFwUpdateRequest < 0 Then
                RaiseEvent FwLoadProgress(8, "", 0)
                Return 8
            End If

            'Send firmware image
            RaiseEvent FwLoadProgress(0, "Start loading ...", 0)
            For j As Integer = 0 To ProgramData.Length - 136 Step 136
                ECode_SendProgramDataBlock = SendProgramDataBlock(TCP_CONNECTION, ProgramData, j)
                If ECode_SendProgramDataBlock = 0 Then
                    RaiseEvent FwLoadProgress(0, "Writing firmware ...", j / ProgramData.Length * 100)
                Else
                    RaiseEvent FwLoadProgress(ECode_SendProgramDataBlock, "", 0)
                    Return ECode_SendProgramDataBlock
                End If
            Next
        Else
            'Firmware is encrypted
            EncryptedFWLaptopLength = System.BitConverter.ToUInt32(Bin, &H100)
            EncryptedFWLength = System.BitConverter.ToUInt32(Bin, &H104)

            ReDim ProgramData(EncryptedFWLaptopLength - 1)
            For j As Integer = 0 To ProgramData.Length - 1
                ProgramData(j) = Bin(j + &H108)
            Next

            Dim PlainTextBytesLaptop As Byte()
            Try
                PlainTextBytesLaptop = AESDecrypt(ProgramData, "FW_PASSWORD_PLACEHOLDER", "FW_SALT_PLACEHOLDER")
            Catch ex As Exception
                RaiseEvent FwLoadProgress(1, "", 0)
                Return 1
            End Try

            ReDim ProgramData(EncryptedFWLength - 1)
            For j As Integer = 0 To ProgramData.Length - 1
                ProgramData(j) = Bin(j + &H108 + EncryptedFWLaptopLength)
            Next

            Dim PlainTextBytes As Byte()
            Try
                PlainTextBytes = AESDecrypt(ProgramData, "FW_PASSWORD_PLACEHOLDER", "FW_SALT_PLACEHOLDER")
            Catch ex As Exception
                RaiseEvent FwLoadProgress(1, "", 0)
                Return 1
            End Try

            'Connection   
            RaiseEvent FwLoadProgress(0, "Connecting device ...", 0)
            TCP.Disconnect()
            If TCP.Connect(IPAddress, 1001, 2000) > 0 Then
                RaiseEvent FwLoadProgress(5, "", 0)
                Return 5
            End If

            ECode_SendFwUpdateRequest = SendDummyCommand(TCP_CONNECTION)

            If ECode_SendFwUpdateRequest > 0 Then
                RaiseEvent FwLoadProgress(1, "", 0)
                Return 1
            End If

            ECode_SendFwUpdateRequest = SendFwUpdateRequest(TCP_CONNECTION)

            If ECode_SendFwUpdateRequest > 0 Then
                TCP.Disconnect()
                RaiseEvent FwLoadProgress(0, "Device reboot ...", 0)

                Thread.Sleep(7000)

                Do
                    If TCP.Connect(IPAddress, 1001, 2000) = 0 Then
                        Exit Do
                    End If
                    i = i + 1
                    If i > 30 Then
                        RaiseEvent FwLoadProgress(5, "", 0)
                        Return 5
                    End If
                Loop

                ECode_SendFwUpdateRequest = SendDummyCommand(TCP_CONNECTION)

                If ECode_SendFwUpdateRequest > 0 Then
                    RaiseEvent FwLoadProgress(1, "", 0)
                    Return 1
                End If

                ECode_SendFwUpdateRequest = SendFwUpdateRequest(TCP_CONNECTION)

                If ECode_SendFwUpdateRequest > 0 Then
                    RaiseEvent FwLoadProgress(6, "", 0)
                    Return 6
                End If

            ElseIf ECode_SendFwUpdateRequest < 0 Then
                RaiseEvent FwLoadProgress(8, "", 0)
                Return 8
            End If

            'Send firmware image
            RaiseEvent FwLoadProgress(0, "Start loading ...", 0)
            For j As Integer = 0 To PlainTextBytesLaptop.Length - 136 Step 136
                ECode_SendProgramDataBlock = SendProgramDataBlock(TCP_CONNECTION, PlainTextBytesLaptop, j)
                If ECode_SendProgramDataBlock = 0 Then
                    RaiseEvent FwLoadProgress(0, "Writing firmware ...", j / (EncryptedFWLaptopLength + EncryptedFWLength) * 100)
                Else
                    RaiseEvent FwLoadProgress(ECode_SendProgramDataBlock, "", 0)
                    Return ECode_SendProgramDataBlock
                End If
            Next

            SendFwUpdateHalfCompletion(TCP_CONNECTION)

            For j As Integer = 0 To PlainTextBytes.Length - 136 Step 136
                ECode_SendProgramDataBlock = SendProgramDataBlock(TCP_CONNECTION, PlainTextBytes, j)
                If ECode_SendProgramDataBlock = 0 Then
                    RaiseEvent FwLoadProgress(0, "Writing firmware ...", (j + EncryptedFWLaptopLength) / (EncryptedFWLaptopLength + EncryptedFWLength) * 100)
                Else
                    RaiseEvent FwLoadProgress(ECode_SendProgramDataBlock, "", 0)
                    Return ECode_SendProgramDataBlock
                End If
            Next

        End If
        If SendFwUpdateCompletion(TCP_CONNECTION) > 0 Then
            RaiseEvent FwLoadProgress(6, "", 0)
            Return 6
        End If

        RaiseEvent FwLoadProgress(0, "Firmware successfully loaded", 100)
        TCP.Disconnect()
        Return 0
    End Function

    ''' <summary>
    ''' Only frames built after this call use the new start byte. The value is not validated.
    ''' </summary>
    Public Function SetMsgStx(ByVal Stx As Byte) As Integer Implements _SeedFwLoader.SetMsgStx
        _Stx = Stx
        Return 0
    End Function

    ''' <summary>
    ''' Sends 136 bytes of srcBuf starting at Offset and checks the device's echoed checksum. It
    ''' returns 6 on transport failure or a 30 s response timeout, and 7 on a checksum mismatch.
    ''' Otherwise it returns the device status byte, where 0 means accepted.
    ''' </summary>
    Private Function SendProgramDataBlock(ByVal ConType As Integer, ByVal srcBuf() As Byte, ByVal Offset As Integer) As Integer

        Dim CmdBuf(), RspBuf() As Byte
        Dim CheckSum As Integer
        Dim i As Integer

        ' One 141-byte frame is used only when the device's reported maximum exceeds 140. The
        ' frame holds 4 header bytes, 136 data bytes and the &HF7 terminator.
        If MaxCmdLen > 140 Then
            ReDim CmdBuf(140)
            ReDim RspBuf(12)

            CheckSum = 0

            CmdBuf(0) = _Stx
            CmdBuf(1) = ID_M
            CmdBuf(2) = &H0
            CmdBuf(3) = &HF1

            ' This requires Offset + 135 to be a valid index in srcBuf, which the callers' loop
            ' bounds ensure.
            For i = 0 To 135
                CmdBuf(4 + i) = srcBuf(Offset + i)
            Next

            CmdBuf(140) = &HF7

            If ConType = TCP_CONNECTION Then
                If TCP.WriteCommand(CmdBuf) > 0 Then
                    Return 6
                End If
                If TCP.ReadCommandResponse(RspBuf, 30000) > 0 Then
                    Return 6
                End If
            Else
                If USB.WriteCommand(CmdBuf) > 0 Then
                    Return 6
                End If
                If USB.ReadCommandResponse(RspBuf, 30000) > 0 Then
                    Return 6
                End If
            End If

            ' The checksum sums data bytes 4 through 139 only, and the low byte is compared with
            ' response byte 4. For data bytes summing to 300, the device must echo 44 (300 And
            ' &HFF).
            For i = 4 To CmdBuf.Length - 2
                CheckSum = CheckSum + CmdBuf(i)
            Next

            If RspBuf(4) <> (CheckSum And &HFF) Then
                Return 7
            End If

            ' A nonzero status byte is passed up unchanged and becomes the Load method's return
            ' value.
            Return RspBuf(5)
        Else


            ' In the small-frame format, each 13-byte frame carries a chunk index in byte 4 and 7
            ' data bytes in bytes 5 through 11.
            ReDim CmdBuf(12)
            ReDim RspBuf(12)

            CheckSum = 0

            CmdBuf(0) = _Stx
            CmdBuf(1) = ID_M
            CmdBuf(2) = &H0
            CmdBuf(3) = &HF1
            CmdBuf(12) = &HF7

            ' The block is split into 20 chunks, numbered 0 to 19. Chunks 0 to 18 carry 19 * 7 =
            ' 133 bytes, and chunk 19 carries the last 3, for 136 in total.
            For block = 0 To &H13
                CmdBuf(4) = block
                ' Chunk 19 reads offsets 133 to 135 and zero-fills its last 4 payload bytes, so
                ' nothing past the block is read.
                If block < 19 Then
                    For idx = 0 To &H6
                        CmdBuf(5 + idx) = srcBuf(Offset + &H7 * block + idx)
                    Next
                Else
                    For idx = 0 To &H6
                        If idx < 3 Then
                            CmdBuf(5 + idx) = srcBuf(Offset + &H7 * block + idx)
                        Else
                            CmdBuf(5 + idx) = &H0
                        End If
                    Next
                End If

                If ConType = TCP_CONNECTION Then
                    If TCP.WriteCommand(CmdBuf) > 0 Then
                        Return 6
                    End If
                    If TCP.ReadCommandResponse(RspBuf, 30000) > 0 Then
                        Return 6
                    End If
                Else
                    If USB.WriteCommand(CmdBuf) > 0 Then
                        Return 6
                    End If
                    If USB.ReadCommandResponse(RspBuf, 30000) > 0 Then
                        Return 6
                    End If
                End If

                ' The sum runs over all 7 payload bytes of every chunk, but the zero padding adds
                ' nothing. The total therefore equals the sum of the 136 data bytes, as in the
                ' large-frame format.
                For i = 5 To CmdBuf.Length - 2
                    CheckSum = CheckSum + CmdBuf(i)
                Next
            Next

            ' The closing frame reuses the last chunk's payload with index &HFF. Only the response
            ' to this frame is checked for checksum and status.
            CmdBuf(4) = &HFF

            If ConType = TCP_CONNECTION Then
                If TCP.WriteCommand(CmdBuf) > 0 Then
                    Return 6
                End If
                If TCP.ReadCommandResponse(RspBuf, 30000) > 0 Then
                    Return 6
                End If
            Else
                If USB.WriteCommand(CmdBuf) > 0 Then
                    Return 6
                End If
                If USB.ReadCommandResponse(RspBuf, 30000) > 0 Then
                    Return 6
                End If
            End If

            If RspBuf(4) <> (CheckSum And &HFF) Then
                Return 7
            End If


            Return RspBuf(5)

        End If
    End Function

    ''' <summary>
    ''' Sends the update-request frame (command &amp;HF0, sub-code 0) and waits up to 3 s for a
    ''' reply. It returns 1 on write or read failure, -1 when reply byte 11 is 1, and 0 otherwise.
    ''' </summary>
    Private Function SendFwUpdateRequest(ByVal ConType As Integer) As Integer

        Dim CmdBuf(12), RspBuf(12) As Byte

        CmdBuf(0) = _Stx
        CmdBuf(1) = ID_M
        CmdBuf(2) = &H0
        CmdBuf(3) = &HF0

        CmdBuf(4) = &H0
        CmdBuf(5) = &H0
        CmdBuf(6) = &H0
        CmdBuf(7) = &H0
        CmdBuf(8) = &H0
        CmdBuf(9) = &H0
        CmdBuf(10) = &H0
        CmdBuf(11) = &H0

        CmdBuf(12) = &HF7

        If ConType = TCP_CONNECTION Then
            If TCP.WriteCommand(CmdBuf) > 0 Then
                Return 1
            End If
            If TCP.ReadCommandResponse(RspBuf, 3000) > 0 Then
                Return 1
            End If
        Else
            If USB.WriteCommand(CmdBuf) > 0 Then
                Return 1
            End If
            If USB.ReadCommandResponse(RspBuf, 3000) > 0 Then
                Return 1
            End If
        End If

        If RspBuf(11) = &H1 Then
            Return -1
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' This is the same command as the request, with sub-code 1 in byte 4. It is write-only, so 0
    ''' means only that the frame was written.
    ''' </summary>
    Private Function SendFwUpdateCompletion(ByVal ConType As Integer) As Integer

        Dim CmdBuf(12) As Byte

        CmdBuf(0) = _Stx
        CmdBuf(1) = ID_M
        CmdBuf(2) = &H0
        CmdBuf(3) = &HF0

        CmdBuf(4) = &H1
        CmdBuf(5) = &H0
        CmdBuf(6) = &H0
        CmdBuf(7) = &H0
        CmdBuf(8) = &H0
        CmdBuf(9) = &H0
        CmdBuf(10) = &H0
        CmdBuf(11) = &H0

        CmdBuf(12) = &HF7

        If ConType = TCP_CONNECTION Then
            If TCP.WriteCommand(CmdBuf) > 0 Then
                Return 1
            End If
        Else
            If USB.WriteCommand(CmdBuf) > 0 Then
                Return 1
            End If
        End If

        Return 0

    End Function

    ''' <summary>
    ''' This is sub-code 2 of the same command, also write-only. It is sent between the two
    ''' container segments.
    ''' </summary>
    Private Function SendFwUpdateHalfCompletion(ByVal ConType As Integer) As Integer

        Dim CmdBuf(12) As Byte

        CmdBuf(0) = _Stx
        CmdBuf(1) = ID_M
        CmdBuf(2) = &H0
        CmdBuf(3) = &HF0

        CmdBuf(4) = &H2
        CmdBuf(5) = &H0
        CmdBuf(6) = &H0
        CmdBuf(7) = &H0
        CmdBuf(8) = &H0
        CmdBuf(9) = &H0
        CmdBuf(10) = &H0
        CmdBuf(11) = &H0

        CmdBuf(12) = &HF7

        If ConType = TCP_CONNECTION Then
            If TCP.WriteCommand(CmdBuf) > 0 Then
                Return 1
            End If
        Else
            If USB.WriteCommand(CmdBuf) > 0 Then
                Return 1
            End If
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Command &amp;HF with an empty payload, used as a probe. Any completed reply within 3 s
    ''' counts as success, and the reply bytes are ignored.
    ''' </summary>
    Private Function SendDummyCommand(ByVal ConType As Integer) As Integer

        Dim CmdBuf(12), RspBuf(12) As Byte

        CmdBuf(0) = _Stx
        CmdBuf(1) = ID_M
        CmdBuf(2) = &H0
        CmdBuf(3) = &HF

        CmdBuf(4) = &H0
        CmdBuf(5) = &H0
        CmdBuf(6) = &H0
        CmdBuf(7) = &H0
        CmdBuf(8) = &H0
        CmdBuf(9) = &H0
        CmdBuf(10) = &H0
        CmdBuf(11) = &H0

        CmdBuf(12) = &HF7

        If ConType = TCP_CONNECTION Then
            If TCP.WriteCommand(CmdBuf) > 0 Then
                Return 1
            End If
            If TCP.ReadCommandResponse(RspBuf, 3000) > 0 Then
                Return 1
            End If
        Else
            If USB.WriteCommand(CmdBuf) > 0 Then
                Return 1
            End If
            If USB.ReadCommandResponse(RspBuf, 3000) > 0 Then
                Return 1
            End If
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Decrypts AES-256 CBC data and strips a 2-byte header, which it stores in ID_M and MaxCmdLen
    ''' as a side effect. Callers must therefore decrypt before building frames. A wrong key or
    ''' corrupt data surfaces as an exception, which callers turn into code 1.
    ''' </summary>
    Private Function AESDecrypt(ByVal CipherData() As Byte, ByVal password As String, ByVal salt As String) As Byte()
        Dim Iterations As Integer = 2
        Dim KeySize As Integer = 256
        Dim Riv = "IV_PLACEHOLDER16"
        ' The IV, salt and password strings are each reversed before use. The IV string must be 16
        ' ASCII characters to give the 16-byte IV that the 128-bit block size needs.
        Dim ivStringBytes As Byte() = Encoding.ASCII.GetBytes(ReverseString(Riv))
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(ReverseString(salt))
        ' The key comes from Rfc2898DeriveBytes with 2 iterations. Asking for 256 / 8 = 32 bytes
        ' gives an AES-256 key.
        Dim derivedPassword As New Rfc2898DeriveBytes(ReverseString(password), saltValueBytes, Iterations)
        Dim keyBytes As Byte() = derivedPassword.GetBytes(KeySize / 8)
        Dim symmetricKey As New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC
        Dim Header() As Byte = New Byte() {0, 0}
        ' The output is sized to the full cipher length, which is always more than the decrypted
        ' payload. ReadAtLeast with throwOnEndOfStream False stops at the end without error,
        ' leaving the tail of Image zero.
        Dim Image(CipherData.Length - 1) As Byte
        Using decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, ivStringBytes)
            Using memoryStream As New MemoryStream(CipherData)
                Using cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
                    cryptoStream.Read(Header, 0, Header.Length)
                    cryptoStream.ReadAtLeast(Image, Image.Length, False)
                    memoryStream.Close()
                    cryptoStream.Close()
                End Using
            End Using
        End Using

        symmetricKey.Clear()

        ' These values persist in fields after the call. With two decrypts in a row, the later one
        ' wins.
        ID_M = Header(0)
        MaxCmdLen = Header(1)

        Return Image
    End Function

    ''' <summary>
    ''' Reverses a string one character at a time, so "abc" becomes "cba". An empty input returns an
    ''' empty string.
    ''' </summary>
    Private Function ReverseString(ByVal stringToReverse As String) As String
        Dim final As String = ""
        Dim size As Integer = 0
        If stringToReverse = "" Then
            final = ""
            Return (final)
        End If
        size = stringToReverse.Length
        For i = size - 1 To 0 Step -1
            final = final & stringToReverse.Substring(i, 1)
        Next
        Return final
    End Function

End Class
