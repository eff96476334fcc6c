' Stand-in for an ASIO sound card and its driver, which are not on these machines: one driver
' with two inputs and two outputs. Started on an input channel, it hands its caller that
' channel's samples at 48 kHz in blocks paced in real time, read from the WAV file that the
' environment variable SEED_ASIO_WAV names (channel k feeds input k, a mono file feeds both; it
' loops; silence when unset). Samples that the caller plays on the outputs it takes and drops.
Public Class AsioDriver

    Public Const SampleRate As Integer = 48000
    Const BlockSize As Integer = 512

    Public ReadOnly Property InputChannelNames As String() = {"Input 1", "Input 2"}
    Public ReadOnly Property OutputChannelNames As String() = {"Output 1", "Output 2"}

    Public Event AudioAvailable(ByVal Samples As Single())

    Dim Name As String
    Dim Worker As Thread
    Dim Running As Boolean

    Public Shared Function GetDriverNames() As String()
        Return {"Seed ASIO Stand-In"}
    End Function

    Public Sub New(ByVal DriverName As String)
        If Array.IndexOf(GetDriverNames(), DriverName) < 0 Then
            Throw New ArgumentException("No ASIO driver named " & DriverName)
        End If
        Name = DriverName
    End Sub

    Public Function ShowControlPanel() As Integer
        Console.WriteLine("Control panel of " & Name & ": no window to show here")
        Return 0
    End Function

    ''' <summary>
    ''' Hands input InputChannel to AudioAvailable block by block; Output, when given, is read at
    ''' the same pace, interleaved over the outputs, and dropped.
    ''' </summary>
    Public Sub Start(ByVal InputChannel As Integer, ByVal Output As ISampleProvider)
        Dim Input As Single() = ReadInput(InputChannel)
        Running = True
        Worker = New Thread(Sub() Run(Input, Output))
        Worker.Start()
    End Sub

    Public Sub [Stop]()
        Running = False
        If Worker IsNot Nothing Then Worker.Join()
    End Sub

    Private Sub Run(ByVal Input As Single(), ByVal Output As ISampleProvider)
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        Dim Dropped(BlockSize * OutputChannelNames.Length - 1) As Single
        Dim Position As Integer = 0
        Dim Blocks As Long = 0

        While Running
            Dim Block(BlockSize - 1) As Single
            For i As Integer = 0 To BlockSize - 1
                Block(i) = Input(Position)
                Position = (Position + 1) Mod Input.Length
            Next
            If Output IsNot Nothing Then Output.Read(Dropped, 0, Dropped.Length)

            Blocks += 1
            Dim msDue As Long = Blocks * BlockSize * 1000 \ SampleRate - Clock.ElapsedMilliseconds
            If msDue > 0 Then Thread.Sleep(CInt(msDue))
            RaiseEvent AudioAvailable(Block)
        End While
    End Sub

    Private Shared Function ReadInput(ByVal Channel As Integer) As Single()
        Dim WavFile As String = Environment.GetEnvironmentVariable("SEED_ASIO_WAV")
        If String.IsNullOrEmpty(WavFile) Then Return New Single(BlockSize - 1) {}

        Using Reader As New WaveFileReader(WavFile)
            Dim Source As ISampleProvider = Reader.ToSampleProvider()
            If Source.WaveFormat.SampleRate <> SampleRate Then
                Source = New WdlResamplingSampleProvider(Source, SampleRate)
            End If
            Dim Channels As Integer = Source.WaveFormat.Channels
            Dim Samples As New List(Of Single)
            Dim Buffer(Channels * 4096 - 1) As Single
            Dim Count As Integer = Source.Read(Buffer, 0, Buffer.Length)
            While Count > 0
                For i As Integer = Math.Min(Channel, Channels - 1) To Count - 1 Step Channels
                    Samples.Add(Buffer(i))
                Next
                Count = Source.Read(Buffer, 0, Buffer.Length)
            End While
            Return Samples.ToArray()
        End Using
    End Function

End Class
