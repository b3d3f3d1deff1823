Option Strict On
Option Explicit On


Partial Public Class MainWindow
    Inherits System.Windows.Window
    
    '''<summary>
    '''mnuExit Name field
    '''</summary>
    Friend WithEvents mnuExit As System.Windows.Controls.MenuItem
    
    '''<summary>
    '''lblDemoMode Name field
    '''</summary>
    Friend WithEvents lblDemoMode As System.Windows.Controls.Label
    
    '''<summary>
    '''rButStd Name field
    '''</summary>
    Friend WithEvents rButStd As System.Windows.Controls.RadioButton
    
    '''<summary>
    '''rButGrad Name field
    '''</summary>
    Friend WithEvents rButGrad As System.Windows.Controls.RadioButton
    
    '''<summary>
    '''btnLocal Name field
    '''</summary>
    Friend WithEvents btnLocal As System.Windows.Controls.Button
    
    '''<summary>
    '''btnRemote Name field
    '''</summary>
    Friend WithEvents btnRemote As System.Windows.Controls.Button
    
    '''<summary>
    '''lvPumps Name field
    '''</summary>
    Friend WithEvents lvPumps As System.Windows.Controls.ListView
    
    '''<summary>
    '''grdVwPumps Name field
    '''</summary>
    Friend WithEvents grdVwPumps As System.Windows.Controls.GridView
    
    '''<summary>
    '''colRate1 Name field
    '''</summary>
    Friend WithEvents colRate1 As System.Windows.Controls.GridViewColumn
    
    '''<summary>
    '''colRate2 Name field
    '''</summary>
    Friend WithEvents colRate2 As System.Windows.Controls.GridViewColumn
    
    '''<summary>
    '''stkGrad Name field
    '''</summary>
    Friend WithEvents stkGrad As System.Windows.Controls.StackPanel
    
    '''<summary>
    '''txtGradDur Name field
    '''</summary>
    Friend WithEvents txtGradDur As System.Windows.Controls.TextBox
    
    '''<summary>
    '''btnStartStopGradient Name field
    '''</summary>
    Friend WithEvents btnStartStopGradient As System.Windows.Controls.Button
    
    '''<summary>
    '''btnStopAllPumps Name field
    '''</summary>
    Friend WithEvents btnStopAllPumps As System.Windows.Controls.Button
    
    '''<summary>
    '''lblWarning Name field
    '''</summary>
    Friend WithEvents lblWarning As System.Windows.Controls.Label
    
    '''<summary>
    '''stkGradBox Name field
    '''</summary>
    Friend WithEvents stkGradBox As System.Windows.Controls.StackPanel
    
    '''<summary>
    '''cnvsGradient Name field
    '''</summary>
    Friend WithEvents cnvsGradient As System.Windows.Controls.Canvas
    
    '''<summary>
    '''lineGradTime Name field
    '''</summary>
    Friend WithEvents lineGradTime As System.Windows.Shapes.Line
    
    '''<summary>
    '''cnvsYaxis Name field
    '''</summary>
    Friend WithEvents cnvsYaxis As System.Windows.Controls.Canvas
    
    '''<summary>
    '''cnvsGradTime Name field
    '''</summary>
    Friend WithEvents cnvsGradTime As System.Windows.Controls.Canvas
    
End Class
