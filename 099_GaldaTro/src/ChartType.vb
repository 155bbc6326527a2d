''' <summary>
''' Integer-backed chart kinds; Unknown is zero, so unset values default to it.
''' </summary>
Public Enum ChartType As Integer
    Unknown = 0
    ChartAsObject = 1
    ChartAsSheet = 2
End Enum
