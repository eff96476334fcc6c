' Declares the late-bound COM dispatch contract for the firmware loader: callable methods with
' fixed dispatch IDs in one interface, and progress reports in a separate event interface.
Imports System.Runtime.InteropServices


<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SeedFwLoader

    <DispId(2)> _
    Function Init(ByVal Seed As Integer) As Integer
    <DispId(4)> _
    Function LoadSFU_USB(ByVal FwFile As String, ByVal Port As String, ByVal Baudrate As Integer) As Integer
    <DispId(3)> _
    Function LoadSFU_TCP(ByVal FwFile As String, ByVal IPAddress As String) As Integer
    <DispId(5)> _
    Function SetMsgStx(ByVal Stx As Byte) As Integer
End Interface

''' <summary>
''' Callers receive FwLoadProgress through dispatch ID 1 of this interface.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface SeedFwLoaderEvents
    <DispId(1)> _
    Sub FwLoadProgress(ByVal ErrorCode As Integer, ByVal Status As String, ByVal Progress As Integer)
End Interface
