' Describes a link source by URI type and host and can only be built through Create from a path
' string. Equality and hashing both use the two fields, so equal infos collapse to one entry in a
' hash set.
Namespace Models
Public Class SrcLmUriInfo
    Implements IEquatable(Of SrcLmUriInfo)

    Private _UriType As SrcLmUriType

    Public ReadOnly Property UriType As SrcLmUriType
        Get
            Return _UriType
        End Get
    End Property

    Private _Host As String

    Public ReadOnly Property Host As String
        Get
            Return _Host
        End Get
    End Property

    Private Sub New(ByVal uriTypeValue As SrcLmUriType, ByVal hostValue As String)
        _UriType = uriTypeValue
        _Host = hostValue
    End Sub

    Public Shared Function Create(ByVal absolutePath As String) As SrcLmUriInfo
        Dim parsedUri As Uri = Nothing
        If Not Uri.TryCreate(absolutePath, UriKind.Absolute, parsedUri) Then
            ' Strings that do not parse as absolute URIs get type Invalid and a Nothing host; e.g.
            ' "docs/a.txt" is relative and lands here.
            Return New SrcLmUriInfo(SrcLmUriType.Invalid, Nothing)
        Else
            Dim srcUriType = Utils.SrcLmUriTypeUtils.CreateSrcLmUriType(parsedUri)
            Return New SrcLmUriInfo(srcUriType, parsedUri.Host)
        End If
    End Function

    Public Overloads Function Equals(other As SrcLmUriInfo) As Boolean Implements IEquatable(Of SrcLmUriInfo).Equals
        Return UriType = other.UriType And Host = other.Host
    End Function

    Public Overrides Function Equals(obj As Object) As boolean
        If object.ReferenceEquals(Nothing, obj) Then
            return False
        End If
        If object.ReferenceEquals(Me, obj) Then
            return True
        End If

        ' Requires the exact same runtime type, so an instance of a derived type never equals a
        ' base instance.
        If obj.GetType() IsNot Me.GetType() Then
            return False
        End If
        return Equals(CType(obj, SrcLmUriInfo))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' A Nothing host hashes as 0, keeping the hash consistent with Equals for invalid infos.
        Return UriType.GetHashCode() Xor If(Host is Nothing, 0, Host.GetHashCode())
    End Function
End Class
End Namespace
