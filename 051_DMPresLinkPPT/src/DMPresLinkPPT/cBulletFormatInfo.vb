' Holds a PowerPoint bullet format as plain public fields and can duplicate itself, so a snapshot
' can be kept and changed without touching the source.
Imports System.Diagnostics.CodeAnalysis
Imports System.Windows.Media.Animation
Imports DMPresLinkPPT.DMLogging
Imports EvtaTra
Imports DMVBLibB
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
    Public Class cBulletFormatInfo
        Public bCharacter As Integer 'type specific
        Public bType As PpBulletType
        Public bStyle As PpNumberedBulletStyle
        Public bVisible As Boolean
        Public bIndentLevel As Integer
        Public bBulletFontName As String
        Public bBulletFontNameAscii As String
        Public bBulletFontNameFarEast As String

        Public Function GetCopy() As cBulletFormatInfo
            ' Member-wise copy. The enum, number and Boolean fields are value types and the
            ' strings are immutable, so the copy shares no mutable state with this instance.
            Return New cBulletFormatInfo() With {
                .bCharacter = bCharacter,
                .bType = bType,
                .bStyle = bStyle,
                .bVisible = bVisible,
                .bIndentLevel = bIndentLevel,
                .bBulletFontName = bBulletFontName,
                .bBulletFontNameAscii = bBulletFontNameAscii,
                .bBulletFontNameFarEast = bBulletFontNameFarEast
            }
        End Function
    End Class
End Namespace
