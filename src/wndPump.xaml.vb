Public Class wndPump

    ''' <summary>
    ''' 1-based number of the pump in Pump.
    ''' </summary>
    Public pumpIndex As Integer

    Private Sub wndPump_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim Pmp As clsPump = Pump(pumpIndex - 1)
        txtRate1.Text = Pmp.PumpRate1
        txtRate2.Text = Pmp.PumpRate2
        cmbSyringeSize.ItemsSource = syringeSizes
        cmbSyringeSize.SelectedItem = Pmp.SyringeSize
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Dim Pmp As clsPump = Pump(pumpIndex - 1)
        Pmp.PumpRate1 = Val(txtRate1.Text.Replace(",", "."))
        Pmp.PumpRate2 = Val(txtRate2.Text.Replace(",", "."))
        ' A size the pump reported that is not in syringeSizes stays as it is.
        If cmbSyringeSize.SelectedItem IsNot Nothing Then Pmp.SyringeSize = cmbSyringeSize.SelectedItem
        DialogResult = True
    End Sub
End Class
