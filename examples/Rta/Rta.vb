' Rta <input channel> [<lower band> <higher band>]
' Lists the ASIO drivers, opens the first one's control panel, prints the RTA of the input channel
' a few times, then, given a band range (indexes 0..30 of the 31 bands), runs the auto-EQ over it.
Module Rta

    ''' <summary>
    ''' Being WithEvents lets Analyser_AeqProgress print the progress while RunAutoEQ blocks.
    ''' </summary>
    WithEvents Analyser As New SeedRta

    Function Main(ByVal args As String()) As Integer
        Dim Drivers As String() = Analyser.GetAvailableAsioDrivers()
        For d As Integer = 0 To Drivers.Length - 1
            Console.WriteLine("Driver " & d & ": " & Drivers(d) & ", available: " & Analyser.IsAsioDeviceAvailable(d))
            Console.WriteLine("  " & Analyser.GetAsioInpChannelCount(d) & " inputs: " & String.Join(", ", Analyser.GetAsioInpChannelNames(d)))
            Console.WriteLine("  " & Analyser.GetAsioOutChannelCount(d) & " outputs: " & String.Join(", ", Analyser.GetAsioOutChannelNames(d)))
        Next
        ' Driver 0 is used throughout, and the control panel result is ignored.
        Analyser.ShowAsioControlPanel(0)

        Dim Message As String = Analyser.StartRTA(0, CInt(args(0)))
        If Message <> "" Then
            Console.WriteLine(Message)
            Return 1
        End If
        ' The meters are read once a second while the driver's thread keeps replacing them.
        For i As Integer = 1 To 3
            Thread.Sleep(1000)
            Console.WriteLine("Mic level: " & Analyser.GetMicLeveldB().ToString("0.0") & " dBFS")
            Console.WriteLine("Bands (Hz:dB): " & Bands(Analyser.GetRtaMeterdB()))
        Next
        Analyser.StopRTA()
        ' The auto-EQ runs only when both band bounds are given.
        If args.Length < 3 Then Return 0

        Console.Write("Auto-EQ: ")
        ' The maximum gain step is 12, and the channel and the band range come from the arguments.
        Message = Analyser.RunAutoEQ(0, CInt(args(0)), 12, CInt(args(1)), CInt(args(2)))
        Console.WriteLine()
        If Message <> "" Then
            Console.WriteLine(Message)
            Return 1
        End If
        Console.WriteLine("Normalised response (Hz:dB): " & Bands(Analyser.GetAeqNormMeasuredB()))
        ' There is one filter per band in the range, and entry i is band args(1) + i.
        For i As Integer = 0 To Analyser.GetAeqFilterFreq().Length - 1
            Console.WriteLine("Filter " & Analyser.GetAeqFilterFreq()(i) & " Hz: type " & Analyser.GetAeqFilterType()(i) & _
                ", gain " & Analyser.GetAeqFilterGainIdx()(i) & " steps, Q index " & Analyser.GetAeqFilterQIdx()(i))
        Next
        Return 0
    End Function

    Function Bands(ByVal Levels As Double()) As String
        ' The labels follow the 31 bands in order, from 20 Hz to 20 kHz.
        Dim Freq As String() = {"20", "25", "31.5", "40", "50", "63", "80", "100", "125", "160", "200", "250", "315", "400", "500", _
            "630", "800", "1k", "1.25k", "1.6k", "2k", "2.5k", "3.15k", "4k", "5k", "6.3k", "8k", "10k", "12.5k", "16k", "20k"}
        ' Select's index b pairs each level with its label, so Levels may have at most 31 entries;
        ' "0" rounds each level to a whole dB.
        Return String.Join(" ", Levels.Select(Function(l, b) Freq(b) & ":" & l.ToString("0")))
    End Function

    Sub Analyser_AeqProgress(ByVal Progress As Integer) Handles Analyser.AeqProgress
        ' Write without a newline keeps all 11 progress values on one line.
        Console.Write(Progress & "% ")
    End Sub

End Module
