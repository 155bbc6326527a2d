''' <summary>
''' Describes one product as plain public fields. The constructor copies its six arguments into the
''' fields of the same meaning, in the order given. FullName is not among those arguments, so it
''' stays Nothing until a caller assigns it. Every field remains writable afterwards.
''' </summary>
Public Class ProductInfo

    Public CodeName As String
    Public Name As String
    Public DllName As String
    Public DllDeploymentFolder As String
    Public ClientProductID As String
    Public RepresentsProduct As Boolean
    ''' <summary>The product's full display name, set after construction.</summary>
    Public FullName As String

    Public Sub New(ByVal vCodeName As String, ByVal vName As String, ByVal vDllName As String, ByVal vDllDeploymentFolder As String, ByVal vClientProductID As String, ByVal vRepresentsProduct As Boolean)

        CodeName = vCodeName
        Name = vName
        DllName = vDllName
        DllDeploymentFolder = vDllDeploymentFolder
        ClientProductID = vClientProductID
        RepresentsProduct = vRepresentsProduct

    End Sub

End Class
