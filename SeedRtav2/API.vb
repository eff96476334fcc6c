' Declares two late-bound COM dispatch interfaces. IRta lists the methods a COM client calls, and
' RtaEvents lists the callbacks that client receives. Each member carries a fixed DispId, with the
' event ids starting at 100 so they stay apart from the method ids.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComInterfaceType

''' <summary>
''' Because the interface is IDispatch-only, clients look members up by DispId at run time, so
''' renumbering or reusing an id breaks existing callers without any compile error.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface RtaEvents
    'SeedRta && TuningPanel events
    <DispId(100)> Sub RtaDataAvailable(ByVal ErrorCode As Integer)
    <DispId(101)> Sub AeqProgress(ByVal Progress As Integer)
End Interface


<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface IRta
    <DispId(1)> Function GetAvailableAsioDrivers() As String()
    <DispId(2)> Function IsAsioDeviceAvailable(ByVal DevIndex As Integer) As Boolean
    <DispId(3)> Function GetAsioInpChannelNames(ByVal DevIndex As Integer) As String()
    <DispId(4)> Function GetAsioOutChannelNames(ByVal DevIndex As Integer) As String()
    <DispId(5)> Function GetAsioInpChannelCount(ByVal DevIndex As Integer) As Integer
    <DispId(6)> Function GetAsioOutChannelCount(ByVal DevIndex As Integer) As Integer
    <DispId(7)> Function ShowAsioControlPanel(ByVal DevIndex As Integer) As Integer
    <DispId(8)> Function GetMicLeveldB() As Double
    <DispId(9)> Function GetRtaMeterdB() As Double()
    <DispId(10)> Function StartRTA(ByVal DevIndex As Integer, ByVal RecCh As Integer) As String
    <DispId(11)> Function StopRTA() As String
    <DispId(12)> Function GetAeqFilterType() As Integer()
    <DispId(13)> Function GetAeqFilterFreq() As Integer()
    <DispId(14)> Function GetAeqFilterGainIdx() As Integer()
    <DispId(15)> Function GetAeqFilterQIdx() As Integer()
    ''' <summary>
    ''' Late-bound callers pass these five Integer arguments by position, so reordering them
    ''' silently changes their meaning.
    ''' </summary>
    <DispId(16)> Function RunAutoEQ(ByVal DevIndex As Integer, ByVal RecCh As Integer, ByVal _
          MaxAbsFiltGainStep As Integer, ByVal AeqLowerFreqBand As Integer, ByVal _
          AeqHigherFreqBand As Integer) As String
    <DispId(17)> Function GetAeqNormMeasuredB() As Double()


End Interface
