''' <summary>
''' clsPump against the pump stand-in, over a pseudo-terminal pair made by socat.
''' </summary>
Public Class PumpTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temporary folder, so the link paths are unique to it and
    ''' Dispose removes them together.
    ''' </summary>
    Private ReadOnly folder As String = IO.Directory.CreateTempSubdirectory().FullName
    Private ReadOnly pcSide As String = IO.Path.Combine(folder, "pc")
    Private ReadOnly pumpSide As String = IO.Path.Combine(folder, "pump")
    Private ReadOnly socat As Process
    Private standIn As PumpStandIn

    Public Sub New()
        ' socat joins two raw, echo-free pseudo-terminals linked at pcSide and pumpSide, so bytes
        ' written at one end are read at the other.
        socat = Process.Start("socat", $"pty,raw,echo=0,link={pcSide} pty,raw,echo=0,link={pumpSide}")
        ' The links exist only once socat has made them, so opening a port before this wait could
        ' fail.
        WaitFor(Function() IO.File.Exists(pcSide) AndAlso IO.File.Exists(pumpSide))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' standIn is set only by Connect, so it is Nothing in tests that never connect.
        standIn?.Dispose()
        socat.Kill()
        socat.WaitForExit()
        IO.Directory.Delete(folder, True)
    End Sub

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        ' A condition still false after 20 seconds fails the test with "timed out" instead of
        ' hanging it.
        Dim deadline = Now.AddSeconds(20)
        While Not condition()
            Assert.True(Now < deadline, "timed out")
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Connects as connectToPumps does.</summary>
    Private Function Connect(idn As Integer, syringeSize As Integer) As clsPump
        standIn = New PumpStandIn(pumpSide, idn, syringeSize)
        Dim Pmp = New clsPump With {.comPort = pcSide}
        Pmp.setCOMport(pcSide)
        ' PumpStandIn answers CmdSyringe with its syringeSize, so SyringeSize becomes 20 in the
        ' first test.
        Pmp.SyringeSize = Pmp.getSyringeType
        Pmp.setColor({&H1F, &H0})
        Pmp.setControlMode()
        Return Pmp
    End Function

    <Fact>
    Public Sub ConnectIdentifiesThePumpAndTakesControl()
        Dim Pmp = Connect(&H6000002, 20)
        Assert.Equal(&H6000002, Pmp.getIDN)
        Assert.Equal(20, Pmp.SyringeSize)
        Assert.Equal(New Byte() {&H1F, &H0}, standIn.Color)
        Assert.True(standIn.PcControl)
    End Sub

    <Fact>
    Public Sub PumpingEmptiesTheSyringeUntilStoppedOrStalled()
        ' At 30 ml/min, Update removes 0.5 ml per second, so this 1 ml syringe empties in about 2
        ' seconds.
        Dim Pmp = Connect(&H6000001, 1)
        Dim changed As New List(Of String)
        AddHandler Pmp.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)

        Pmp.setSpeed(30)
        Pmp.StartPumping()
        Assert.Equal(30, standIn.Speed)
        ' Each getState call sets VolumeLeft, which raises the PropertyChanged event checked next.
        WaitFor(Function() Pmp.getState = eState.Pump AndAlso Pmp.VolumeLeft < 1)
        Assert.Contains("VolumeLeft", changed)

        Pmp.StopPumping()
        Assert.Equal(eState.Idle, Pmp.getState)
        Assert.True(Pmp.VolumeLeft > 0)

        Pmp.StartPumping()
        WaitFor(Function() Pmp.getState = eState.Stalled)
        ' Update clamps the volume to exactly 0 when it sets Stalled.
        Assert.Equal(0, Pmp.VolumeLeft)
    End Sub

    <Fact>
    Public Sub FillRefillsTheSyringe()
        Dim Pmp = Connect(&H6000001, 5)
        ' At 600 ml/min (10 ml/s), the 5 ml syringe stalls in about half a second.
        Pmp.setSpeed(600)
        Pmp.StartPumping()
        WaitFor(Function() Pmp.getState = eState.Stalled)

        Pmp.Retract()
        Assert.Equal(eState.Retract, Pmp.getState)
        ' Refilling 5 ml over RefillSeconds takes about 1 second, then Update clamps the volume to
        ' 5 and sets Idle.
        WaitFor(Function() Pmp.getState = eState.Idle)
        Assert.Equal(5, Pmp.VolumeLeft)
    End Sub

    <Fact>
    Public Sub ModesReachThePump()
        Dim Pmp = Connect(&H6000001, 5)
        ' Request returns only after PumpStandIn has set its fields and answered, so reading them
        ' straight after is in order.
        Pmp.setRemoteMode()
        Assert.True(standIn.Remote)
        Pmp.setLocalMode()
        Assert.False(standIn.Remote)
        Pmp.setControlModeScreen()
        Assert.False(standIn.PcControl)
    End Sub

    <Fact>
    Public Sub APumpThatDoesNotAnswerTimesOut()
        Dim Pmp As New clsPump
        ' Nothing answers on pumpSide, so the read fails after the 1000 ms ReadTimeout.
        Pmp.setCOMport(pcSide)
        Assert.Throws(Of TimeoutException)(Function() Pmp.getIDN)
    End Sub

    <Fact>
    Public Sub ADemoPumpStartsAndStopsWithoutAPort()
        Dim Pmp As New clsPump
        Pmp.setSpeed(1)
        Pmp.StartPumping()
        Assert.Equal(eState.Pump, Pmp.state)
        Pmp.Retract()
        Pmp.StopPumping()
        Assert.Equal(eState.Idle, Pmp.state)
    End Sub
End Class
