' Finds serial-attached pumps when the window loads, or builds three demo pumps when none are
' found, then binds them to the list view and drives them one at a time or through a timed linear
' gradient. Three DispatcherTimers share the work: a 1 s state timer resets Start/Stop captions
' from polled pump states, a 100 ms demo timer simulates refilling, and a 250 ms gradient timer
' moves each pump's speed from PumpRate1 toward PumpRate2. Starting or ending a gradient swaps the
' gradient timer and the state timer. DrawGradient redraws the rate lines and both axes whenever
' rates or the duration change, reusing one line per pump in pLine. flReady keeps the text and
' radio handlers idle until loading finishes.
Imports Microsoft.VisualBasic.FileIO

Imports System.Threading
Imports System.Windows.Threading
Imports System.Management
Imports System.Windows.Media.Effects

Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.Threading.Tasks


Public Class MainWindow

    ''' <summary>
    ''' Gradient timer; it runs only during a gradient, while the state timer is stopped.
    ''' </summary>
    Dim dpTimer As New DispatcherTimer
    Dim dpTimerState As New DispatcherTimer
    Dim dpTimerStateDemoMode As New DispatcherTimer

    ''' <summary>
    ''' Gradient clock; gradTimer_tick reads its milliseconds and converts them to seconds.
    ''' </summary>
    Dim sw As New Diagnostics.Stopwatch

    Dim elapsedTime As Single
    Dim gradientDuration As Single
    ''' <summary>
    ''' One canvas line per pump, at the same index as in Pump; it is sized once at load, and
    ''' DrawGradient indexes it by pump number.
    ''' </summary>
    Dim pLine() As Line
    ''' <summary>
    ''' Set only at the end of loading, so handlers raised earlier skip their work.
    ''' </summary>
    Dim flReady As Boolean = False


    ''' <summary>
    ''' Timers are wired, the window is shown and the cursor set to wait before the serial scan runs
    ''' on a worker task, so the window is on screen while the scan runs. The pump count after the
    ''' scan decides demo mode.
    ''' </summary>
    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        AddHandler dpTimer.Tick, AddressOf gradTimer_tick
        dpTimer.Interval = New TimeSpan(0, 0, 0, 0, 250)

        AddHandler dpTimerState.Tick, AddressOf StateTimer_tick
        dpTimerState.Interval = New TimeSpan(0, 0, 1)

        AddHandler dpTimerStateDemoMode.Tick, AddressOf StateTimerDemoMode_tick
        dpTimerStateDemoMode.Interval = New TimeSpan(0, 0, 0, 0, 100)

        Me.Show()
        stkGrad.Visibility = Visibility.Collapsed
        stkGradBox.Visibility = Visibility.Collapsed

        Me.Cursor = Cursors.Wait
        ' Only the pumps that connectToPumps adds to Pump matter here; its return value is not
        ' used.
        Await Task.Run(Function() connectToPumps())

        If Pump.Count = 0 Then
            MessageBox.Show("No pumps are connected!" & vbNewLine & "DEMO MODE", "Warning")
            Me.lblDemoMode.Visibility = Visibility.Visible
            flDemoMode = True

            ' Three simulated pumps with zero rates and a syringe size of 5; Index is 1-based,
            ' matching the CommandParameter numbers the buttons pass.
            For i = 0 To 2
                Dim Pmp As New clsPump

                Pmp.PumpRate1 = 0
                Pmp.PumpRate2 = 0
                Pmp.SyringeSize = 5
                Pmp.PumpType = ePumpType.Standard
                Pmp.Col = PumpColor(Pump.Count)
                Pmp.Index = Pump.Count + 1

                Pump.Add(Pmp)
            Next
        End If

        lvPumps.ItemsSource = Pump

        Me.Cursor = Cursors.Arrow

        ' Val only accepts a period as decimal point, so a comma is swapped first; "1,5" then
        ' gives 1.5 rather than 1.
        gradientDuration = Val(txtGradDur.Text.Replace(",", "."))
        ReDim pLine(Pump.Count - 1)

        For i = 0 To Pump.Count - 1
            pLine(i) = New Line With {.Stroke = PumpColor(i),
                                      .StrokeThickness = 1,
                                      .X1 = 0,
                                      .X2 = 0
                                      }

            cnvsGradient.Children.Add(pLine(i))
        Next

        DrawGradient()

        flReady = True
        Me.SizeToContent = SizeToContent.Height
        stkGradBox.Visibility = Visibility.Collapsed

        ' State polling begins only after pumps, lines and plot exist; the demo timer runs only in
        ' demo mode.
        dpTimerState.Start()
        If flDemoMode Then dpTimerStateDemoMode.Start()

    End Sub

    ''' <summary>
    ''' CommandParameter holds the 1-based pump number, hence the -1. retractStartTime is what
    ''' StateTimerDemoMode_tick measures the simulated refill from, and demo pumps get the Retract
    ''' state here because no device reports it.
    ''' </summary>
    Public Sub btnFill_Click(sender As Object, e As RoutedEventArgs)
        Dim pNum As Integer = CType(sender, Button).CommandParameter

        Pump(pNum - 1).Retract()
        Pump(pNum - 1).BtnStartStopContent = "Start"

        Pump(pNum - 1).retractStartTime = Now
        If flDemoMode Then Pump(pNum - 1).state = eState.Retract

    End Sub


    ''' <summary>
    ''' The clicked button's own caption decides whether to start or stop. Before a start, the speed
    ''' is set to PumpRate1, and there is a 100 ms pause between the two commands.
    ''' </summary>
    Public Sub btnStartStop_Click(sender As Object, e As RoutedEventArgs)

        Dim btn As Button = sender
        Dim pNum As Integer = btn.CommandParameter

        If btn.Content = "Start" Then
            Pump(pNum - 1).BtnStartStopContent = "Stop"
            Pump(pNum - 1).setSpeed(Pump(pNum - 1).PumpRate1)
            Thread.Sleep(100)
            Pump(pNum - 1).StartPumping()
        Else
            Pump(pNum - 1).BtnStartStopContent = "Start"
            Pump(pNum - 1).StopPumping()
        End If

    End Sub

    ''' <summary>
    ''' Opens a modal editor for the one selected pump, passing its 1-based index, and redraws on
    ''' return because its settings may have changed.
    ''' </summary>
    Private Sub lvPumps_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles lvPumps.MouseLeftButtonUp
        If lvPumps.SelectedItems.Count = 1 Then
            Dim wndPmp As New wndPump With {.pumpIndex = lvPumps.SelectedIndex + 1}
            wndPmp.Title = "Pump # " & lvPumps.SelectedIndex + 1
            wndPmp.ShowDialog()
            DrawGradient()
        End If
    End Sub

    ''' <summary>
    ''' Queries WMI for serial ports and configures each whose description matches the adapter
    ''' string: port, syringe size read from the device, color pair, control mode, then pump type
    ''' from the IDN. A failure on one port shows its message and the loop goes on with the next.
    ''' </summary>
    Private Function connectToPumps() As Boolean

        Dim objMOS As ManagementObjectSearcher
        Dim objMOC As ManagementObjectCollection
        Dim objMO As ManagementObject
        Dim comPort As String


        objMOS = New ManagementObjectSearcher("SELECT * FROM Win32_SerialPort")
        objMOC = objMOS.Get

        For Each objMO In objMOC
            If objMO.Properties("Description").Value.ToString.Contains("Silicon Labs CP210") Then
                Try
                    comPort = objMO.Properties("DeviceID").Value.ToString

                    Dim Pmp = New clsPump With {.comPort = comPort}

                    Pmp.setCOMport(comPort)
                    Pmp.SyringeSize = Pmp.getSyringeType

                    Pmp.setColor({pumpCol(Pump.Count, 0), pumpCol(Pump.Count, 1)})
                    Pmp.setControlMode()

                    Dim IDN = Pmp.getIDN
                    ' Each of the two IDN values maps to one pump type; any other value leaves
                    ' PumpType as it was.
                    If (IDN = &H6000001) Then Pmp.PumpType = ePumpType.Standard
                    If (IDN = &H6000002) Then Pmp.PumpType = ePumpType.Jumbo

                    Pmp.Col = PumpColor(Pump.Count)
                    ' Index and color are taken from Pump.Count before the Add, so the nth pump
                    ' found gets Index n and color slot n-1.
                    Pmp.Index = Pump.Count + 1
                    Pump.Add(Pmp)
                Catch ex As Exception
                    MessageBox.Show(ex.Message)

                End Try
            End If
        Next
        Return True
    End Function


    ''' <summary>
    ''' The button caption holds the running state. Text that Val cannot parse gives 0, which is
    ''' rejected here along with negative values.
    ''' </summary>
    Private Sub btnStartStopGradient_Click(sender As Object, e As RoutedEventArgs) Handles btnStartStopGradient.Click

        If btnStartStopGradient.Content = "Start Gradient" Then

            btnStartStopGradient.Content = "Stop Gradient"

            gradientDuration = Val(txtGradDur.Text.Replace(",", "."))
            If gradientDuration <= 0 Then
                MessageBox.Show("Gradient duration cannot be zero", "Warning")
                btnStartStopGradient.Content = "Start Gradient"
                Exit Sub
            End If

            DrawGradient()

            lvPumps.IsEnabled = False
            txtGradDur.IsEnabled = False

            ' Only pumps showing Start are started at PumpRate1; pumps already running keep their
            ' speed until the first tick sets it.
            For i = 0 To Pump.Count - 1
                If Pump(i).BtnStartStopContent = "Start" Then
                    Pump(i).BtnStartStopContent = "Stop"
                    Pump(i).setSpeed(Pump(i).PumpRate1)
                    Thread.Sleep(100)
                    Pump(i).StartPumping()
                End If
            Next
            elapsedTime = 0
            sw.Restart()

            ' The state timer pauses because gradTimer_tick polls pump states itself.
            dpTimerState.Stop()
            dpTimer.Start()

        Else
            btnStartStopGradient.Content = "Start Gradient"
            lvPumps.IsEnabled = True
            txtGradDur.IsEnabled = True

            dpTimer.Stop()
            sw.Stop()
            dpTimerState.Start()
            lineGradTime.X1 = 0
            lineGradTime.X2 = 0

        End If


    End Sub

    ''' <summary>
    ''' Speed is linear in time: rate = R1 + (R2 - R1) * t / T. With R1 = 2, R2 = 6, T = 120 s and t
    ''' = 30 s, rate = 3. On the tick where t reaches T, the timers switch back first, but the rest
    ''' of the tick still runs with that final t.
    ''' </summary>
    Private Sub gradTimer_tick()

        elapsedTime = sw.ElapsedMilliseconds / 1000

        If elapsedTime >= gradientDuration Then
            dpTimer.Stop()
            sw.Stop()
            lvPumps.IsEnabled = True
            txtGradDur.IsEnabled = True
            btnStartStopGradient.Content = "Start Gradient"
            dpTimerState.Start()
        End If

        Dim ElapsedTimeLine As Single = cnvsGradient.ActualWidth * elapsedTime / gradientDuration
        lineGradTime.X1 = ElapsedTimeLine
        lineGradTime.X2 = ElapsedTimeLine

        For i = 0 To Pump.Count - 1
            Dim rate = Pump(i).PumpRate1 + (Pump(i).PumpRate2 - Pump(i).PumpRate1) * elapsedTime / gradientDuration
            If flDemoMode = False Then
                ' Running hardware pumps get the new rate after a 200 ms pause; idle ones get
                ' their caption reset. No commands are sent in demo mode.
                Select Case Pump(i).getState
                    Case eState.Pump
                        Thread.Sleep(200)
                        Pump(i).setSpeed(rate)
                    Case eState.Idle
                        Pump(i).BtnStartStopContent = "Start"
                End Select
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rmax starts at 1, so the vertical scale never drops below 1. Canvas Y grows downward, so Y =
    ''' height * (1 - rate / Rmax); a rate of 3 with Rmax 6 on a 200-high canvas gives Y = 100.
    ''' </summary>
    Private Sub DrawGradient()

        Dim flWarning As Boolean = False

        Dim Rmax As Single = 1
        For index = 0 To Pump.Count - 1
            Dim Pmp As clsPump = Pump(index)

            If Pmp.PumpRate1 > Rmax Then Rmax = Pmp.PumpRate1
            If Pmp.PumpRate2 > Rmax Then Rmax = Pmp.PumpRate2
        Next

        For index = 0 To Pump.Count - 1

            Dim Pmp As clsPump = Pump(index)
            ' Minutes a full syringe lasts: ml / (ml/min).
            Dim syringeMinutes As Single = Pmp.SyringeSize / ((Pmp.PumpRate1 + Pmp.PumpRate2) / 2)

            Dim gLine = pLine(index)

            If Rmax > 0 Then
                gLine.X1 = 0
                gLine.Y1 = cnvsGradient.ActualHeight * (1 - Pmp.PumpRate1 / Rmax)

                ' Syringe time is compared in seconds. When both rates are zero, the Single
                ' division gives infinity, so the line spans the full width with no warning.
                If syringeMinutes * 60 >= gradientDuration Then
                    'no warning
                    gLine.X2 = cnvsGradient.ActualWidth
                    gLine.Y2 = cnvsGradient.ActualHeight * (1 - Pmp.PumpRate2 / Rmax)
                Else
                    'warning
                    flWarning = True
                    ' With syringeMinutes 1 (60 s) and a 120 s gradient, the line stops at half the
                    ' canvas width, and Y2 is the interpolated rate at that point.
                    gLine.X2 = cnvsGradient.ActualWidth * 60 * syringeMinutes / gradientDuration
                    gLine.Y2 = cnvsGradient.ActualHeight * (1 - (Pmp.PumpRate1 + (Pmp.PumpRate2 - Pmp.PumpRate1) * syringeMinutes * 60 / gradientDuration) / Rmax)

                End If
            End If

        Next
        If flWarning Then
            lblWarning.Content = "Warning: One or more pumps do not have sufficient volume for the gradient!"
        Else
            lblWarning.Content = "Warning:-"
        End If

        'Scale X axis - Duration
        cnvsGradTime.Children.Clear()
        ' Six ticks at fifths of the width, labelled with whole seconds; a 300 s gradient gives 0,
        ' 60, 120, 180, 240, 300. The -2 and -10 offsets shift marks and labels left onto their
        ' positions.
        For i = 0 To 5

            Dim pos As Single = (cnvsGradient.ActualWidth * i) / 5 - 2
            Dim hLine = New Line With {.Stroke = Brushes.Gray,
                                      .StrokeThickness = 1,
                                      .X1 = pos,
                                      .X2 = pos,
                                      .Y1 = 0,
                                      .Y2 = 5
                                      }

            cnvsGradTime.Children.Add(hLine)

            Dim gt As Single = (gradientDuration * i) / 5
            Dim lbl = New Label With {.Content = gt.ToString("f0"),
                                        .Foreground = Brushes.Gray,
                                        .VerticalContentAlignment = VerticalAlignment.Top
                                       }

            Canvas.SetLeft(lbl, pos - 10)
            Canvas.SetTop(lbl, 0)

            cnvsGradTime.Children.Add(lbl)

        Next


        'Scale Y axis - Pump Flow Rate

        cnvsYaxis.Children.Clear()

        ' The tick step grows with Rmax: 1 up to 5, then 2 up to 10, then 5; an Rmax of 12 gives
        ' labels 0, 5 and 10.
        Dim step_ As Integer = 1

        If Rmax > 5 Then
            step_ = 2
        End If

        If Rmax > 10 Then
            step_ = 5
        End If

        If Rmax > 0 Then
            For i As Integer = 0 To Rmax Step step_

                Dim pos As Integer = cnvsYaxis.ActualHeight * (1 - i / Rmax)

                Dim hLine = New Line With {.Stroke = Brushes.Gray,
                                      .StrokeThickness = 1,
                                      .X1 = 0,
                                      .X2 = 3,
                                      .Y1 = pos,
                                      .Y2 = pos
                                      }

                cnvsYaxis.Children.Add(hLine)

                Dim lbl = New Label With {.Content = i,
                                        .Foreground = Brushes.Gray,
                                        .VerticalContentAlignment = VerticalAlignment.Top
                                       }

                Canvas.SetLeft(lbl, 0)
                ' The -15 offset raises each label so it sits beside its tick.
                Canvas.SetTop(lbl, pos - 15)

                cnvsYaxis.Children.Add(lbl)

            Next
        End If
    End Sub

    Private Sub rButGrad_Checked(sender As Object, e As RoutedEventArgs) Handles rButGrad.Checked

        stkGrad.Visibility = Visibility.Visible
        stkGradBox.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Hiding is skipped until loading finishes.
    ''' </summary>
    Private Sub rButStd_Checked(sender As Object, e As RoutedEventArgs) Handles rButStd.Checked
        If flReady Then
            stkGrad.Visibility = Visibility.Collapsed
            stkGradBox.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Only a positive parsed duration is applied; any other text leaves the previous duration and
    ''' plot in place.
    ''' </summary>
    Private Sub txtGradDur_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtGradDur.TextChanged
        If flReady = False Then Exit Sub
        Dim duration As Single = Val(txtGradDur.Text.Replace(",", "."))
        If duration > 0 Then
            gradientDuration = duration
            DrawGradient()
        End If
    End Sub

    ''' <summary>
    ''' Puts every pump back into screen control mode; both the Closing handler and the Exit menu
    ''' call it.
    ''' </summary>
    Private Sub cleanUP()
        If Pump.Count > 0 Then
            For i = 0 To Pump.Count - 1
                Pump(i).setControlModeScreen()
            Next
        End If
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        cleanUP()
    End Sub

    ''' <summary>
    ''' Polls each hardware pump once a second; idle, stalled or faulted pumps get the Start
    ''' caption, so pumps that stopped by themselves show it.
    ''' </summary>
    Private Sub StateTimer_tick()

        For i = 0 To Pump.Count - 1
            If flDemoMode = False Then
                Select Case Pump(i).getState
                    Case eState.Idle, eState.Stalled, eState.Fault
                        Pump(i).BtnStartStopContent = "Start"

                End Select
            End If
        Next

    End Sub

    ''' <summary>
    ''' Simulates a refill that fills the syringe linearly over 5000 ms. With SyringeSize 5, after
    ''' 2000 ms VolumeLeft is 2; from 5000 ms on, the state becomes Idle and VolumeLeft equals the
    ''' syringe size.
    ''' </summary>
    Private Sub StateTimerDemoMode_tick()
        For i = 0 To Pump.Count - 1
            If Pump(i).state = eState.Retract Then
                Dim elapsedMs As Single = (Now - Pump(i).retractStartTime).TotalMilliseconds
                Dim vol As Single = Pump(i).SyringeSize * elapsedMs / 5000

                If vol >= Pump(i).SyringeSize Then
                    Pump(i).state = eState.Idle
                    Pump(i).VolumeLeft = Pump(i).SyringeSize
                Else
                    Pump(i).VolumeLeft = vol
                End If

            ElseIf Pump(i).state = eState.Idle Or Pump(i).state = eState.Stalled Or Pump(i).state = eState.Fault Then
                Pump(i).BtnStartStopContent = "Start"

            End If
        Next
    End Sub

    ''' <summary>
    ''' End stops the program at once without raising the window's Closing event, so cleanUP must
    ''' run here first.
    ''' </summary>
    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        cleanUP()
        End
    End Sub

    ''' <summary>
    ''' Stops every pump and also ends a running gradient, restoring the controls and the state
    ''' timer as Stop Gradient does.
    ''' </summary>
    Private Sub btnStopAllPumps_Click(sender As Object, e As RoutedEventArgs) Handles btnStopAllPumps.Click
        For i = 0 To Pump.Count - 1
            Pump(i).BtnStartStopContent = "Start"
            Pump(i).StopPumping()
        Next

        dpTimer.Stop()
        lvPumps.IsEnabled = True
        txtGradDur.IsEnabled = True
        btnStartStopGradient.Content = "Start Gradient"

        dpTimerState.Start()
        lineGradTime.X1 = 0
        lineGradTime.X2 = 0


    End Sub

    ''' <summary>
    ''' The button backgrounds mark which mode is active; the mode command is sent to every pump.
    ''' </summary>
    Private Sub btnLocal_Click(sender As Object, e As RoutedEventArgs) Handles btnLocal.Click
        btnLocal.Background = SystemColors.ControlBrush
        btnRemote.Background = Brushes.White

        For i = 0 To Pump.Count - 1
            Pump(i).setLocalMode()
        Next

    End Sub

    Private Sub btnRemote_Click(sender As Object, e As RoutedEventArgs) Handles btnRemote.Click
        btnLocal.Background = Brushes.White
        btnRemote.Background = SystemColors.ControlBrush
        For i = 0 To Pump.Count - 1
            Pump(i).setRemoteMode()
        Next
    End Sub
End Class
