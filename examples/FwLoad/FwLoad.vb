' FwLoad <seed> <firmware file> tcp <address> [stx <hex byte>]
' FwLoad <seed> <firmware file> usb <port> <baudrate> [stx <hex byte>]
Module FwLoad

    WithEvents Loader As New SeedFwLoader

    Function Main(ByVal args As String()) As Integer
        Dim Result As Integer
        Dim StxAt As Integer = Array.IndexOf(args, "stx")

        Loader.Init(CInt(args(0)))
        If StxAt > 0 Then Loader.SetMsgStx(Convert.ToByte(args(StxAt + 1), 16))

        If args(2) = "tcp" Then
            Result = Loader.LoadSFU_TCP(args(1), args(3))
        Else
            Result = Loader.LoadSFU_USB(args(1), args(3), CInt(args(4)))
        End If

        Console.WriteLine("Return code: " & Result)
        Return Result
    End Function

    Sub Loader_FwLoadProgress(ByVal ErrorCode As Integer, ByVal Status As String, ByVal Progress As Integer) Handles Loader.FwLoadProgress
        Console.WriteLine("FwLoadProgress: error " & ErrorCode & ", " & Progress & "%, " & Status)
    End Sub

End Module
