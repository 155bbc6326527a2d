Public Class iDimension
    Private Const gcDimension As String = "Dim"
    Private Const gcName As String = "N"
    Private Const gcValue As String = "V"
    Private Const gcDataType As String = "T"

    Public Name As String
    Public Value As Object
    ''' <summary>
    ''' Nothing here checks that the value is a dmDimType constant.
    ''' </summary>
    Public DataType As String 'One of iLinkLibConst.dmDimType constants
    Public ValueStr As String 'Value converted to String. Used to persist date
                            'correctly.
End Class
