' One class: these tests set SEED_ASIO_WAV, which the ASIO stand-in reads.
Public Class SeedRtaTests

    ' Writes 4 s of mono 48 kHz audio: a 1 kHz sine over pink noise.
    Private Shared Sub UseWav(ByVal SinePeak As Single, ByVal PinkGain As Single)
        Dim Wav As String = Path.GetTempFileName()
        ' This holds 4 s at 48 kHz, or 192000 samples.
        Dim Noise(48000 * 4 - 1) As Single
        Dim Pink As New SignalGenerator(48000, 1) With {.Type = SignalGeneratorType.Pink, .Gain = PinkGain}
        Pink.Read(Noise, 0, Noise.Length)
        Using Writer As New WaveFileWriter(Wav, WaveFormat.CreateIeeeFloatWaveFormat(48000, 1))
            For i As Integer = 0 To Noise.Length - 1
                ' The file is mono, so it feeds both driver inputs.
                Writer.WriteSample(Noise(i) + SinePeak * CSng(Math.Sin(2 * Math.PI * 1000 * i / 48000)))
            Next
        End Using
        ' The driver reads this on Start, and it applies process-wide, which is why these tests
        ' share one class.
        Environment.SetEnvironmentVariable("SEED_ASIO_WAV", Wav)
    End Sub

    <Fact>
    Public Sub DriverAndChannelListingAndAnIndexThatNamesNone()
        Dim Rta As New SeedRta
        Assert.Equal(1, Rta.GetAvailableAsioDrivers().Length)
        Assert.True(Rta.IsAsioDeviceAvailable(0))
        Assert.Equal({"Input 1", "Input 2"}, Rta.GetAsioInpChannelNames(0))
        Assert.Equal(2, Rta.GetAsioOutChannelCount(0))
        Assert.Equal(0, Rta.ShowAsioControlPanel(0))

        Assert.False(Rta.IsAsioDeviceAvailable(1))
        Assert.Empty(Rta.GetAsioOutChannelNames(1))
        Assert.Equal(0, Rta.GetAsioInpChannelCount(-1))
        Assert.NotEqual(0, Rta.ShowAsioControlPanel(1))
    End Sub

    <Fact>
    Public Sub RtaOfA1kHzSineAndAChannelThatDoesNotExist()
        ' With no pink noise the input is the sine alone: a mean square of 0.1²/2 = 0.005, about
        ' -23.0 dB.
        UseWav(0.1, 0)
        Dim Rta As New SeedRta
        Dim Events As Integer = 0
        AddHandler Rta.RtaDataAvailable, Sub(ErrorCode) Events += 1

        Assert.Equal("", Rta.StartRTA(0, 0))
        Threading.Thread.Sleep(1000)
        Assert.Equal("", Rta.StopRTA())
        Dim Meter As Double() = Rta.GetRtaMeterdB()
        Assert.InRange(Rta.GetMicLeveldB(), -23.5, -22.5)
        ' Band 17 is 1 kHz.
        Assert.Equal(17, Array.IndexOf(Meter, Meter.Max()))
        ' Bands 11 (250 Hz) and 23 (4 kHz), two octaves away, must be over 15 dB lower.
        Assert.True(Meter(11) < Meter(17) - 15 And Meter(23) < Meter(17) - 15)
        Assert.True(Events > 0)

        Events = 0
        ' Input 2 is past the two inputs, and driver 1 does not exist; both are refused before any
        ' driver starts, so no events arrive.
        Assert.NotEqual("", Rta.StartRTA(0, 2))
        Assert.NotEqual("", Rta.StartRTA(1, 0))
        Threading.Thread.Sleep(200)
        Assert.Equal(0, Events)
    End Sub

    <Fact>
    Public Sub AutoEqCutsThePeakAndAnUpsideDownRangeIsRefused()
        UseWav(0.05, 0.2)
        Dim Rta As New SeedRta
        Dim LastProgress As Integer = -1
        AddHandler Rta.AeqProgress, Sub(Progress) LastProgress = Progress

        ' Bands 6..24 (63 Hz to 5 kHz) give 19 filters, with a maximum step of 6.
        Assert.Equal("", Rta.RunAutoEQ(0, 0, 6, 6, 24))
        Assert.Equal(100, LastProgress)
        Dim Gain As Integer() = Rta.GetAeqFilterGainIdx()
        Assert.Equal(19, Gain.Length)
        Assert.Equal(19, Rta.GetAeqFilterQIdx().Length)
        Assert.Equal(1000, Rta.GetAeqFilterFreq()(17 - 6))
        ' The sine at 1 kHz rises far above the mean, so its step clamps to -6; entries start at
        ' band 6, hence 17 - 6.
        Assert.Equal(-6, Gain(17 - 6))
        For Band As Integer = 6 To 24
            ' Bands at least six away from the sine must stay within two steps of the mean.
            If Math.Abs(Band - 17) >= 6 Then Assert.InRange(Gain(Band - 6), -2, 2)
        Next

        ' Bounds of 20 then 10 are upside down and are refused with a message.
        Assert.NotEqual("", Rta.RunAutoEQ(0, 0, 6, 20, 10))
    End Sub

End Class
