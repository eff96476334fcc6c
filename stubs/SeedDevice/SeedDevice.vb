' Stand-in for a Seed device (no hardware here): it plays the device's side of the firmware
' load protocol exactly as SeedFwLoader writes it, and no more.
' SeedDevice <output file> tcp <address> | serial <path> [stx <hex>] [maxcmd <n>] [split]
' It listens on TCP port 1001 at <address> or opens the serial port <path>, and on the
' completion message writes all program data it received to <output file> and exits.
' With split, each answer goes out in two pieces 50 ms apart.
Module SeedDevice

    Dim Stx As Byte = &HF0
    Dim MaxCmdLen As Integer = 141
    Dim Split As Boolean
    Dim Received As New List(Of Byte)

    Function Main(ByVal args As String()) As Integer
        For i As Integer = 3 To args.Length - 2
            If args(i) = "stx" Then Stx = Convert.ToByte(args(i + 1), 16)
            If args(i) = "maxcmd" Then MaxCmdLen = CInt(args(i + 1))
        Next
        Split = args.Contains("split")

        If args(1) = "tcp" Then
            Dim Listener As New TcpListener(IPAddress.Parse(args(2)), 1001)
            Listener.Start()
            Console.WriteLine("SeedDevice listening on " & args(2) & ":1001")
            Do
                Using Client As TcpClient = Listener.AcceptTcpClient()
                    If Serve(Client.GetStream(), args(0)) Then Return 0
                End Using
            Loop
        End If

        Dim Port As New SerialPort(args(2))
        Port.Open()
        Console.WriteLine("SeedDevice open on " & args(2))
        Return If(Serve(Port.BaseStream, args(0)), 0, 1)
    End Function

    ''' <summary>
    ''' Answers messages until the completion message (True) or the end of the stream (False).
    ''' </summary>
    Function Serve(ByVal s As Stream, ByVal OutFile As String) As Boolean
        Dim Msg(140) As Byte
        Dim CheckSum As Integer = 0

        Try
            Do
                s.ReadExactly(Msg, 0, 4)
                Dim Length As Integer = If(Msg(3) = &HF1 AndAlso MaxCmdLen > 140, 141, 13)
                s.ReadExactly(Msg, 4, Length - 4)
                If Msg(0) <> Stx Then Continue Do

                Dim Rsp(12) As Byte
                Array.Copy(Msg, Rsp, 4)
                Rsp(12) = &HF7

                If Msg(3) = &HF0 And Msg(4) = 1 Then
                    File.WriteAllBytes(OutFile, Received.ToArray())
                    Console.WriteLine("SeedDevice received " & Received.Count & " bytes of program data, written to " & OutFile)
                    Return True
                ElseIf Msg(3) = &HF0 And Msg(4) = 2 Then
                    Continue Do
                ElseIf Msg(3) = &HF1 And Length = 141 Then
                    CheckSum = 0
                    For i As Integer = 4 To 139
                        CheckSum += Msg(i)
                        Received.Add(Msg(i))
                    Next
                    Rsp(4) = CheckSum And &HFF
                ElseIf Msg(3) = &HF1 And Msg(4) = &HFF Then
                    Rsp(4) = CheckSum And &HFF
                    CheckSum = 0
                ElseIf Msg(3) = &HF1 Then
                    For i As Integer = 5 To 11
                        CheckSum += Msg(i)
                        If Msg(4) < 19 Or i < 8 Then Received.Add(Msg(i))
                    Next
                    Rsp(4) = CheckSum And &HFF
                End If

                If Split Then
                    s.Write(Rsp, 0, 6)
                    Threading.Thread.Sleep(50)
                    s.Write(Rsp, 6, 7)
                Else
                    s.Write(Rsp, 0, Rsp.Length)
                End If
            Loop
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
