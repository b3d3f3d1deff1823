''' <summary>
''' Holds program-wide state shared across modules: the pump list, four display brushes with four
''' matching rows of byte pairs, the allowed syringe sizes and a demo-mode flag, followed by pump
''' type and state enums.
''' </summary>
Module mdlDeclarations
    Public Pump As New List(Of clsPump)
    Public PumpColor() As Windows.Media.Brush = {Windows.Media.Brushes.Red, Windows.Media.Brushes.Green, Windows.Media.Brushes.Blue, Windows.Media.Brushes.Purple}
    Public syringeSizes() As Integer = {1, 2, 5, 10, 20, 60}
    ''' <summary>
    ''' Each row holds exactly two bytes, and the row count equals the number of entries in
    ''' PumpColor.
    ''' </summary>
    Public pumpCol(,) As Byte = {{&H0, &HF8}, {&H0, &H4}, {&H1F, &H0}, {&H10, &H80}}
    Public flDemoMode As Boolean = False
End Module

Public Enum ePumpType
    Standard
    Jumbo
End Enum

Public Enum eState
    Idle
    Pump
    Retract
    Stalled
    Fault
End Enum
