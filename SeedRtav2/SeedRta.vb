''' <summary>
''' Analyses live audio from one input channel of an ASIO driver into the 31 one-third-octave bands,
''' and derives auto-EQ gain steps from a pink-noise run. Start opens a driver by index, builds one
''' band-pass filter per band, clears the auto-EQ sums and starts the driver. From then on
''' Asio_AudioAvailable runs on the driver's thread for each block, updating the mic level, the band
''' meters and the sums, and raising RtaDataAvailable. RunAutoEQ goes through Start with pink noise
''' as the output, waits, stops, and turns the sums into the arrays its getters return. StopRTA,
''' which Start also calls first, stops any running driver.
''' </summary>
<ComSourceInterfaces(GetType(RtaEvents))> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class SeedRta
    Implements IRta

    ' Nominal centres of the 31 ISO one-third-octave bands, in Hz.
    Shared ReadOnly BandFreq() As Double = {20, 25, 31.5, 40, 50, 63, 80, 100, 125, 160, 200, 250, 315, 400, _
        500, 630, 800, 1000, 1250, 1600, 2000, 2500, 3150, 4000, 5000, 6300, 8000, 10000, 12500, 16000, 20000}

    ' Q of a one-third-octave band filter.
    Private Const BAND_Q As Single = 4.318
    ''' <summary>
    ''' This is the lowest dB value PowerdB returns and the starting meter value, so a silent band
    ''' (power 0, whose Log10 is -Infinity) reads -120.
    ''' </summary>
    Private Const FLOOR_DB As Double = -120

    ''' <summary>
    ''' This is Nothing while stopped, and it is set only after Driver.Start succeeds. Being
    ''' WithEvents, it wires Asio_AudioAvailable to whichever driver it holds.
    ''' </summary>
    Dim WithEvents Asio As AsioDriver
    ''' <summary>
    ''' There is one filter per entry of BandFreq, in the same order. The filters are rebuilt on
    ''' each Start, so filter state from an earlier run does not carry over.
    ''' </summary>
    Dim Filters() As BiQuadFilter

    Dim MicLeveldB As Double = FLOOR_DB
    ''' <summary>
    ''' This is written on the driver's thread and read by the getters on the caller's thread. Each
    ''' block assigns a new array, so an array a caller got earlier keeps its values.
    ''' </summary>
    Dim RtaMeterdB() As Double = Enumerable.Repeat(FLOOR_DB, 31).ToArray()

    ' Band powers summed over the blocks since the last start, for the auto-EQ.
    Dim BandPowerSum(30) As Double
    ''' <summary>
    ''' This counts the blocks added into BandPowerSum since the last Start, and it is the divisor
    ''' in RunAutoEQ.
    ''' </summary>
    Dim BlockCount As Integer

    ''' <summary>
    ''' These stay empty until a RunAutoEQ succeeds. AeqNormMeasuredB then has all 31 bands, and
    ''' each filter array has one entry per band in the chosen range.
    ''' </summary>
    Dim AeqNormMeasuredB() As Double = {}
    Dim AeqFilterType() As Integer = {}
    Dim AeqFilterFreq() As Integer = {}
    Dim AeqFilterGainIdx() As Integer = {}
    Dim AeqFilterQIdx() As Integer = {}

    ''' <summary>
    ''' The only raise, in Asio_AudioAvailable, passes 0.
    ''' </summary>
    Public Event RtaDataAvailable(ByVal ErrorCode As Integer)
    Public Event AeqProgress(ByVal Progress As Integer)

    Public Function GetAvailableAsioDrivers() As String() Implements IRta.GetAvailableAsioDrivers
        Return AsioDriver.GetDriverNames()
    End Function

    Public Function IsAsioDeviceAvailable(ByVal DevIndex As Integer) As Boolean Implements IRta.IsAsioDeviceAvailable
        ' True only means that the index names a driver. OpenDriver builds a new, unstarted
        ' AsioDriver on each call.
        Return OpenDriver(DevIndex) IsNot Nothing
    End Function

    Public Function GetAsioInpChannelNames(ByVal DevIndex As Integer) As String() Implements IRta.GetAsioInpChannelNames
        Dim Driver As AsioDriver = OpenDriver(DevIndex)
        Return If(Driver Is Nothing, New String() {}, Driver.InputChannelNames)
    End Function

    Public Function GetAsioOutChannelNames(ByVal DevIndex As Integer) As String() Implements IRta.GetAsioOutChannelNames
        Dim Driver As AsioDriver = OpenDriver(DevIndex)
        Return If(Driver Is Nothing, New String() {}, Driver.OutputChannelNames)
    End Function

    Public Function GetAsioInpChannelCount(ByVal DevIndex As Integer) As Integer Implements IRta.GetAsioInpChannelCount
        ' A count derived from the names gives 0 for an index that names no driver.
        Return GetAsioInpChannelNames(DevIndex).Length
    End Function

    Public Function GetAsioOutChannelCount(ByVal DevIndex As Integer) As Integer Implements IRta.GetAsioOutChannelCount
        Return GetAsioOutChannelNames(DevIndex).Length
    End Function

    Public Function ShowAsioControlPanel(ByVal DevIndex As Integer) As Integer Implements IRta.ShowAsioControlPanel
        Dim Driver As AsioDriver = OpenDriver(DevIndex)
        ' This gives 1 when the index names no driver, and otherwise whatever the driver's control
        ' panel call returns.
        Return If(Driver Is Nothing, 1, Driver.ShowControlPanel())
    End Function

    Public Function GetMicLeveldB() As Double Implements IRta.GetMicLeveldB
        Return MicLeveldB
    End Function

    Public Function GetRtaMeterdB() As Double() Implements IRta.GetRtaMeterdB
        Return RtaMeterdB
    End Function

    Public Function StartRTA(ByVal DevIndex As Integer, ByVal RecCh As Integer) As String Implements IRta.StartRTA
        ' Passing Nothing as the output means nothing is played while analysing.
        Return Start(DevIndex, RecCh, Nothing)
    End Function

    Public Function StopRTA() As String Implements IRta.StopRTA
        If Asio IsNot Nothing Then
            Asio.Stop()
            ' Clearing the field also detaches the WithEvents handler, so no later block can
            ' update the meters or the sums.
            Asio = Nothing
        End If
        Return ""
    End Function

    Public Function RunAutoEQ(ByVal DevIndex As Integer, ByVal RecCh As Integer, ByVal MaxAbsFiltGainStep As Integer, _
            ByVal AeqLowerFreqBand As Integer, ByVal AeqHigherFreqBand As Integer) As String Implements IRta.RunAutoEQ
        ' For example, (20, 10) is refused because the lower bound is above the higher one.
        If AeqLowerFreqBand < 0 Or AeqLowerFreqBand > AeqHigherFreqBand Or AeqHigherFreqBand > 30 Then
            Return "The band range must be 0 <= AeqLowerFreqBand <= AeqHigherFreqBand <= 30"
        End If
        If MaxAbsFiltGainStep < 1 Then
            Return "MaxAbsFiltGainStep must be at least 1"
        End If

        Dim Noise As New SignalGenerator(AsioDriver.SampleRate, GetAsioOutChannelCount(DevIndex))
        Noise.Type = SignalGeneratorType.Pink
        ' Start clears BandPowerSum and BlockCount, so the sums read below cover only this noise
        ' run.
        Dim Message As String = Start(DevIndex, RecCh, Noise)
        If Message <> "" Then
            Return Message
        End If

        ' About 3 seconds of pink noise.
        For Progress As Integer = 0 To 100 Step 10
            RaiseEvent AeqProgress(Progress)
            If Progress < 100 Then Thread.Sleep(300)
        Next
        ' The driver stops before the sums are read, so no block changes them mid-calculation.
        StopRTA()

        Dim Bands As IEnumerable(Of Integer) = Enumerable.Range(AeqLowerFreqBand, AeqHigherFreqBand - AeqLowerFreqBand + 1)
        Dim Measured As Double() = BandPowerSum.Select(Function(p) PowerdB(p / BlockCount)).ToArray()
        ' The mean is taken over the chosen bands only; for example, bands 6..24 give 19 values.
        Dim Mean As Double = Bands.Average(Function(b) Measured(b))

        ' The mean is subtracted from all 31 bands, including those outside the range.
        AeqNormMeasuredB = Measured.Select(Function(m) m - Mean).ToArray()
        AeqFilterType = Bands.Select(Function(b) 1).ToArray()
        AeqFilterFreq = Bands.Select(Function(b) CInt(BandFreq(b))).ToArray()
        ' The gain step is the negated, rounded deviation, clamped to ±MaxAbsFiltGainStep. A band
        ' 7.6 dB above the mean gives -8, clamped to -6 when the maximum step is 6; Math.Round
        ' sends 2.5 to 2. Entry i is band AeqLowerFreqBand + i.
        AeqFilterGainIdx = Bands.Select(Function(b) CInt(Math.Clamp(-Math.Round(AeqNormMeasuredB(b)), -MaxAbsFiltGainStep, MaxAbsFiltGainStep))).ToArray()
        AeqFilterQIdx = Bands.Select(Function(b) 0).ToArray()
        Return ""
    End Function

    Public Function GetAeqNormMeasuredB() As Double() Implements IRta.GetAeqNormMeasuredB
        Return AeqNormMeasuredB
    End Function

    Public Function GetAeqFilterType() As Integer() Implements IRta.GetAeqFilterType
        Return AeqFilterType
    End Function

    Public Function GetAeqFilterFreq() As Integer() Implements IRta.GetAeqFilterFreq
        Return AeqFilterFreq
    End Function

    Public Function GetAeqFilterGainIdx() As Integer() Implements IRta.GetAeqFilterGainIdx
        Return AeqFilterGainIdx
    End Function

    Public Function GetAeqFilterQIdx() As Integer() Implements IRta.GetAeqFilterQIdx
        Return AeqFilterQIdx
    End Function

    Private Function OpenDriver(ByVal DevIndex As Integer) As AsioDriver
        Dim Names As String() = AsioDriver.GetDriverNames()
        ' A negative or past-the-end index gives Nothing.
        If DevIndex < 0 Or DevIndex >= Names.Length Then
            Return Nothing
        End If
        Return New AsioDriver(Names(DevIndex))
    End Function

    ''' <summary>
    ''' Stops a running driver, then starts analysing input RecCh of driver DevIndex while it plays Output (or
    ''' nothing); returns "" or what is wrong.
    ''' </summary>
    Private Function Start(ByVal DevIndex As Integer, ByVal RecCh As Integer, ByVal Output As ISampleProvider) As String
        StopRTA()
        Dim Driver As AsioDriver = OpenDriver(DevIndex)
        If Driver Is Nothing Then
            Return "No ASIO driver with index " & DevIndex
        End If
        ' A bad channel is refused before the filters or the sums change, so no events follow.
        If RecCh < 0 Or RecCh >= Driver.InputChannelNames.Length Then
            Return "No input channel " & RecCh & " on " & GetAvailableAsioDrivers()(DevIndex)
        End If

        ' Each filter is a band-pass with constant peak gain at its band centre, at the driver's
        ' sample rate.
        Filters = BandFreq.Select(Function(f) BiQuadFilter.BandPassFilterConstantPeakGain(AsioDriver.SampleRate, f, BAND_Q)).ToArray()
        Array.Clear(BandPowerSum)
        BlockCount = 0
        Try
            Driver.Start(RecCh, Output)
        Catch ex As Exception
            ' The exception message becomes the returned error, and Asio stays Nothing.
            Return ex.Message
        End Try
        Asio = Driver
        Return ""
    End Function

    ''' <summary>
    ''' Each band filter sees every sample in order and keeps its state across blocks, so a block of
    ''' 512 samples costs 31 × 512 = 15872 Transform calls.
    ''' </summary>
    Private Sub Asio_AudioAvailable(ByVal Samples As Single()) Handles Asio.AudioAvailable
        Dim Meter(30) As Double
        Dim Power As Double

        For Band As Integer = 0 To 30
            Power = 0
            For Each Sample As Single In Samples
                Dim Filtered As Double = Filters(Band).Transform(Sample)
                Power += Filtered * Filtered
            Next
            ' Each block's mean square is added to the sum; RunAutoEQ divides the total by
            ' BlockCount to average over blocks.
            BandPowerSum(Band) += Power / Samples.Length
            Meter(Band) = PowerdB(Power / Samples.Length)
        Next
        BlockCount += 1

        ' The unfiltered mean square gives the broadband level. For example, a sine of peak 0.1
        ' has a mean square of 0.005, which gives about -23.0 dB.
        MicLeveldB = PowerdB(Samples.Sum(Function(s) CDbl(s) * s) / Samples.Length)
        RtaMeterdB = Meter
        RaiseEvent RtaDataAvailable(0)
    End Sub

    Private Shared Function PowerdB(ByVal Power As Double) As Double
        ' The level is 10·log10 of the power: 0.001 gives -30 dB, and 0 falls to the floor.
        Return Math.Max(FLOOR_DB, 10 * Math.Log10(Power))
    End Function

End Class
