' Provides serial and TCP transports with the same method shape, returning integer status codes
' where 0 is success. Callers connect, write a command buffer, then read a fixed-size response
' into a buffer they size themselves. A failed write or read tears down the link, so IsConnected
' turns false and Connect must be called again before further commands.
Imports System
Imports System.IO
Imports System.Threading
Imports System.Net.Sockets
Imports System.IO.Ports


Public Class SeedSerial

    ''' <summary>
    ''' Created once in the constructor; Connect reconfigures and reopens this same instance.
    ''' </summary>
    Private ComPort As SerialPort

    Const CONNECTION_SUCCESS As Integer = 0
    Const CONNECTION_FAILED As Integer = 1

    Const COMMAND_SUCCESS As Integer = 0
    Const COMMAND_TIMEOUT As Integer = 1


    Public Sub New()
        ComPort = New SerialPort()
    End Sub


    ''' <summary>
    ''' Closes any open port before applying settings, then uses 8-N-1 framing with no flow control.
    ''' Returns 1 if Open throws, for example for a missing or busy port.
    ''' </summary>
    Public Function Connect(ByVal Port As String, ByVal Baudrate As Integer) As Integer

        If ComPort.IsOpen Then
            ComPort.Close()
        End If

        ComPort.PortName = Port
        ComPort.BaudRate = Baudrate

        ComPort.DataBits = 8
        ComPort.StopBits = StopBits.One
        ComPort.Parity = Parity.None
        ComPort.Handshake = Handshake.None

        Try
            ComPort.Open()
        Catch
            Return CONNECTION_FAILED
        End Try

        Return CONNECTION_SUCCESS
    End Function


    Public Function Disconnect() As Integer

        If ComPort.IsOpen Then
            Try
                ComPort.Close()
            Catch
            End Try
        End If

        Return CONNECTION_SUCCESS
    End Function


    Public Function IsConnected() As Boolean

        Return ComPort.IsOpen
    End Function


    ''' <summary>
    ''' Returns 1 without writing when the port is closed, and closes the port if the write throws.
    ''' </summary>
    Public Function WriteCommand(ByRef cmdBuf As Byte()) As Integer

        If ComPort.IsOpen = False Then
            Return COMMAND_TIMEOUT
        End If

        Try
            ComPort.Write(cmdBuf, 0, cmdBuf.Length)
        Catch
            Try
                ComPort.Close()
            Catch
            End Try
            Return COMMAND_TIMEOUT
        End Try

        Return COMMAND_SUCCESS

    End Function


    ''' <summary>
    ''' Fills cmdBuf in place, so its length is the number of bytes expected. Spins without sleeping
    ''' until that many bytes are buffered or msTimeout passes. For example, with a 4-byte buffer, a
    ''' 500 ms timeout and only 3 bytes buffered, the call returns 1 after about 501 ms and closes
    ''' the port.
    ''' </summary>
    Public Function ReadCommandResponse(ByRef cmdBuf As Byte(), ByVal msTimeout As Integer) As Integer

        Dim dataRead As Integer
        Dim timeStart As Date = Now

        If ComPort.IsOpen = False Then
            Return COMMAND_TIMEOUT
        End If

        Try
            While ComPort.BytesToRead < cmdBuf.Length
                If (Now - timeStart).TotalMilliseconds > msTimeout Then
                    Try
                        ComPort.Close()
                    Catch
                    End Try
                    Return COMMAND_TIMEOUT
                End If
            End While

            dataRead = ComPort.Read(cmdBuf, 0, cmdBuf.Length)

            ' A short read counts as a timeout, and the port is closed like the other failures.
            If dataRead < cmdBuf.Length Then
                Try
                    ComPort.Close()
                Catch
                End Try
                Return COMMAND_TIMEOUT
            End If

        Catch
            Try
                ComPort.Close()
            Catch
            End Try
            Return COMMAND_TIMEOUT
        End Try

        Return COMMAND_SUCCESS
    End Function

End Class


Public Class SeedTCP

    ''' <summary>
    ''' Set only after the stream is obtained, and cleared by Disconnect.
    ''' </summary>
    Private Connected As Boolean = False

    Const CONNECTION_SUCCESS As Integer = 0
    Const CONNECTION_TIMEOUT As Integer = 1
    Const CONNECTION_FAILED As Integer = 2

    Const COMMAND_SUCCESS As Integer = 0
    Const COMMAND_TIMEOUT As Integer = 1

    Private Client As TcpClient

    Private Stream As NetworkStream
    Private HostAddress As String
    Private HostPort As Integer

    ''' <summary>
    ''' Returns 0 at once if already connected, even when called with another host. Otherwise it
    ''' polls every 10 ms; with msTimeout 100 it gives up after eleven sleeps (msWait 110), closes
    ''' the client and returns 1. Exceptions return 2.
    ''' </summary>
    Public Function Connect(ByVal Host As String, ByVal Port As Integer, ByVal msTimeout As Integer) As Integer

        Dim msWait As Integer = 0

        If Connected Then
            Return CONNECTION_SUCCESS
        End If

        Client = New TcpClient()
        Client.NoDelay = True

        Try
            Client.BeginConnect(Host, Port, Nothing, Nothing)

            While Client.Connected = False
                Thread.Sleep(10)
                msWait += 10
                If msWait > msTimeout Then
                    Client.Close()
                    Return CONNECTION_TIMEOUT
                End If
            End While

            Stream = Client.GetStream()
            ' A write that blocks past 5 s throws, and WriteCommand reports this as 1.
            Stream.WriteTimeout = 5000

            Connected = True
        Catch ex As Exception
            Return CONNECTION_FAILED
        End Try


        HostAddress = Host
        HostPort = Port

        Return CONNECTION_SUCCESS
    End Function


    Public Function Disconnect() As Integer

        If Connected = True Then
            Try
                Stream.Close()
                Client.Close()
                Connected = False
            Catch
            End Try
        End If

        Return CONNECTION_SUCCESS
    End Function


    Public Function IsConnected() As Boolean

        Return Connected
    End Function


    ''' <summary>
    ''' If never connected, Stream is Nothing, so the write throws and the call returns 1.
    ''' </summary>
    Public Function WriteCommand(ByRef cmdBuf As Byte()) As Integer

        Try
            Stream.Write(cmdBuf, 0, cmdBuf.Length)
            Return COMMAND_SUCCESS
        Catch ex As Exception
            Disconnect()
            Return COMMAND_TIMEOUT
        End Try

    End Function


    Public Function ReadCommandResponse(ByRef cmdBuf As Byte(), ByVal msTimeout As Integer) As Integer

        Try
            Stream.ReadTimeout = msTimeout
            ' Blocks until cmdBuf is full; a timeout or a closed stream throws, which disconnects
            ' and returns 1.
            Stream.ReadExactly(cmdBuf, 0, cmdBuf.Length)
        Catch ex As Exception
            Disconnect()
            Return COMMAND_TIMEOUT
        End Try

        Return COMMAND_SUCCESS
    End Function

End Class
