''' <summary>
''' One syringe pump on a serial port.
''' Wire form: every request is a command byte and four data bytes; the pump answers every
''' request with four data bytes. Numbers are little-endian: integers as Int32, rates and
''' volumes (ml/min, ml) as Single. Setters are answered with the data they sent.
''' A pump without a port (demo mode) sends nothing and answers 0.
''' </summary>
Public Class clsPump
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Const CmdIDN As Byte = &H1, CmdSyringe As Byte = &H2, CmdColor As Byte = &H3,
                 CmdControl As Byte = &H4, CmdRemote As Byte = &H5, CmdSpeed As Byte = &H6,
                 CmdStart As Byte = &H7, CmdStop As Byte = &H8, CmdRetract As Byte = &H9,
                 CmdState As Byte = &HA, CmdVolume As Byte = &HB

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public comPort As String
    Public state As eState
    Public retractStartTime As Date

    Private port As IO.Ports.SerialPort

    Public Property Index As Integer
    Public Property Col As Brush
    Public Property PumpType As ePumpType

    Private _rate1, _rate2, _volumeLeft As Single
    Private _syringeSize As Integer
    Private _btnStartStopContent As String = "Start"

    Public Property PumpRate1 As Single
        Get
            Return _rate1
        End Get
        Set(value As Single)
            _rate1 = value
            Notify("PumpRate1")
        End Set
    End Property

    Public Property PumpRate2 As Single
        Get
            Return _rate2
        End Get
        Set(value As Single)
            _rate2 = value
            Notify("PumpRate2")
        End Set
    End Property

    Public Property SyringeSize As Integer
        Get
            Return _syringeSize
        End Get
        Set(value As Integer)
            _syringeSize = value
            Notify("SyringeSize")
        End Set
    End Property

    Public Property VolumeLeft As Single
        Get
            Return _volumeLeft
        End Get
        Set(value As Single)
            _volumeLeft = value
            Notify("VolumeLeft")
        End Set
    End Property

    Public Property BtnStartStopContent As String
        Get
            Return _btnStartStopContent
        End Get
        Set(value As String)
            _btnStartStopContent = value
            Notify("BtnStartStopContent")
        End Set
    End Property

    Private Sub Notify(name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub

    Public Sub setCOMport(portName As String)
        port = New IO.Ports.SerialPort(portName, 115200) With {.ReadTimeout = 1000, .WriteTimeout = 1000}
        port.Open()
    End Sub

    ''' <summary>
    ''' Sends one request and returns the pump's four answer bytes. A pump that does not answer
    ''' raises the port's TimeoutException.
    ''' </summary>
    Private Function Request(cmd As Byte, data() As Byte) As Byte()
        Dim answer(3) As Byte
        If port Is Nothing Then Return answer

        port.DiscardInBuffer()
        port.Write({cmd, data(0), data(1), data(2), data(3)}, 0, 5)
        Dim count As Integer = 0
        While count < 4
            count += port.Read(answer, count, 4 - count)
        End While
        Return answer
    End Function

    Private Function Request(cmd As Byte, Optional value As Integer = 0) As Integer
        Return BitConverter.ToInt32(Request(cmd, BitConverter.GetBytes(value)), 0)
    End Function

    Public Function getIDN() As Integer
        Return Request(CmdIDN)
    End Function

    Public Function getSyringeType() As Integer
        Return Request(CmdSyringe)
    End Function

    Public Sub setColor(color() As Byte)
        Request(CmdColor, {color(0), color(1), 0, 0})
    End Sub

    ''' <summary>The PC takes control of the pump.</summary>
    Public Sub setControlMode()
        Request(CmdControl, 1)
    End Sub

    ''' <summary>Control goes back to the pump's own screen.</summary>
    Public Sub setControlModeScreen()
        Request(CmdControl, 0)
    End Sub

    Public Sub setLocalMode()
        Request(CmdRemote, 0)
    End Sub

    Public Sub setRemoteMode()
        Request(CmdRemote, 1)
    End Sub

    ''' <summary>Sets the flow rate in ml/min.</summary>
    Public Sub setSpeed(rate As Single)
        Request(CmdSpeed, BitConverter.GetBytes(rate))
    End Sub

    Public Sub StartPumping()
        Request(CmdStart)
        state = eState.Pump
    End Sub

    Public Sub StopPumping()
        Request(CmdStop)
        state = eState.Idle
    End Sub

    ''' <summary>Draws the plunger back to refill the syringe.</summary>
    Public Sub Retract()
        Request(CmdRetract)
    End Sub

    ''' <summary>Asks the pump for its state and for the volume left in the syringe.</summary>
    Public Function getState() As eState
        state = Request(CmdState)
        VolumeLeft = BitConverter.ToSingle(Request(CmdVolume, {0, 0, 0, 0}), 0)
        Return state
    End Function
End Class
