''' <summary>
''' Integer Office major-version codes with the supported range and sentinels: -1 Unknown and 17 for
''' anything newer. The private constructor blocks instances.
''' </summary>
Public NotInheritable Class OfficeVersion
    Public Const Unknown As Integer = -1
    Public Const V2010 As Integer = 14
    Public Const V2013 As Integer = 15
    Public Const V2016 As Integer = 16
    Public Const LowestSupported As Integer = 14
    Public Const HighestSupported As Integer = 16
    Public Const NextUnreleased As Integer = 17

    Private Sub New()
    End Sub
End Class
