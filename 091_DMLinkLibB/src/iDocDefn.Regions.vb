Imports mshtml
Imports SDMUtilities

''' <summary>
''' This class stores the document definition based on which definitions are used for link/extract/refresh
''' </summary>
Partial Public Class iDocDefn

    Public Regions As New Microsoft.VisualBasic.Collection
    Public FullItemText As String
    Public DocSizeVar As String
    Public DocSizeLTGT As String
    Public DocBodyStartVar As String
    Public DocBodyStartLTGT As String
    Public LastVerifiedInfo As InfoCheckLocate

#Region " XML Constants "

    ' constant for XML tag <DocDefn>
    Public Shared ReadOnly gcDocDefn As String = "DocDefn"
    Private Const gcDocBodyStartVar As String = "DocBodyStartVar"
    Private Const gcDocBodyStartLTGT As String = "DocBodyStartLTGT"
    Private Const gcDocSizeVar As String = "DocSizeVar"
    Private Const gcDocSizeLTGT As String = "DocSizeLTGT"
    Private Const gcRegions As String = "Rgns"
    Private Const gcFullText As String = "FullText"
    Private Const gcRegion As String = "Rgn"
    Private Const gcRgnColor As String = "RgnColor"
    ''' <summary>
    ''' LastVerifiedInfo is kept under the short tag Fresh, not under its field name.
    ''' </summary>
    Private Const gcLastVerifiedInfo As String = "Fresh"

#End Region

End Class
