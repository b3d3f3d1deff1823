''' <summary>
''' Stand-in for the syringe pump, which is a device. It opens a serial port and answers
''' clsPump's requests (see the top of clsPump.vb) as a pump would, from its own state: the IDN
''' and syringe size it is given, the colour, modes and speed it is sent, and a syringe that
''' empties while pumping and refills over RefillSeconds after a retract.
''' </summary>
Public Class PumpStandIn
    Implements IDisposable

    Public ReadOnly IDN, SyringeSize As Integer
    Private Const RefillSeconds As Double = 1
    Public Color(1) As Byte
    Public PcControl, Remote As Boolean
    Public Speed As Single

    Private state As eState = eState.Idle
    Private volume As Single
    Private lastUpdate As Double
    Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly port As IO.Ports.SerialPort
    Private ReadOnly worker As Threading.Thread
    Private closing As Boolean

    Public Sub New(portName As String, idn As Integer, syringeSize As Integer)
        Me.IDN = idn
        Me.SyringeSize = syringeSize
        volume = syringeSize
        port = New IO.Ports.SerialPort(portName, 115200) With {.ReadTimeout = 100}
        port.Open()
        worker = New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub Serve()
        Dim request(4) As Byte
        Dim count As Integer = 0
        While Not closing
            Try
                count += port.Read(request, count, 5 - count)
                If count = 5 Then
                    count = 0
                    port.Write(Answer(request), 0, 4)
                End If
            Catch ex As TimeoutException
            Catch ex As Exception When closing
            End Try
        End While
    End Sub

    Private Function Answer(request() As Byte) As Byte()
        Dim data() As Byte = {request(1), request(2), request(3), request(4)}
        SyncLock Me
            Update()
            Select Case request(0)
                Case clsPump.CmdIDN : Return BitConverter.GetBytes(IDN)
                Case clsPump.CmdSyringe : Return BitConverter.GetBytes(SyringeSize)
                Case clsPump.CmdColor : Color = {data(0), data(1)}
                Case clsPump.CmdControl : PcControl = data(0) = 1
                Case clsPump.CmdRemote : Remote = data(0) = 1
                Case clsPump.CmdSpeed : Speed = BitConverter.ToSingle(data, 0)
                Case clsPump.CmdStart : state = If(volume > 0, eState.Pump, eState.Stalled)
                Case clsPump.CmdStop : state = eState.Idle
                Case clsPump.CmdRetract : state = eState.Retract
                Case clsPump.CmdState : Return BitConverter.GetBytes(CInt(state))
                Case clsPump.CmdVolume : Return BitConverter.GetBytes(volume)
            End Select
        End SyncLock
        Return data
    End Function

    ''' <summary>Brings the volume up to now: it falls with the speed while pumping and rises while retracting.</summary>
    Private Sub Update()
        Dim seconds = clock.Elapsed.TotalSeconds - lastUpdate
        lastUpdate += seconds
        If state = eState.Pump Then
            volume -= Speed / 60 * seconds
            If volume <= 0 Then volume = 0 : state = eState.Stalled
        ElseIf state = eState.Retract Then
            volume += SyringeSize * seconds / RefillSeconds
            If volume >= SyringeSize Then volume = SyringeSize : state = eState.Idle
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        closing = True
        port.Close()
        worker.Join()
    End Sub
End Class
