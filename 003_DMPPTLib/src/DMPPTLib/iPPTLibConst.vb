' Exposes fixed library values through functions: name prefixes for shape and slide images, plus
' script and bullet codes. Every function returns a String, so the numeric codes come back as text
' converted from integers.
Namespace DMPPTLib
Public Class iPPTLibConst

    Public Function dmStdShapeImgPrefix() As String
        Dim vValue As String
        vValue = "ImgStd"
        dmStdShapeImgPrefix = vValue
    End Function

    Public Function dmStdSlideImgPrefix() As String
        Dim vValue As String
        vValue = "Slide"
        dmStdSlideImgPrefix = vValue
    End Function

    ''' <summary>
    ''' The integer is converted to text when assigned, so callers get "-1", not a number.
    ''' </summary>
    Public Function dmScriptSubscript() As String
        Dim vValue As String
        vValue = -1
        dmScriptSubscript = vValue
    End Function

    Public Function dmScriptNormal() As String
        Dim vValue As String
        vValue = 0
        dmScriptNormal = vValue
    End Function
    Public Function dmScriptSuperscript() As String
        Dim vValue As String
        vValue = 1
        dmScriptSuperscript = vValue
    End Function

    ''' <summary>
    ''' Bullet codes run from 0 to 4 in steps of one, from None through RomanUCDot.
    ''' </summary>
    Public Function dmBulletNone() As String
        Dim vValue As String
        vValue = 0
        dmBulletNone = vValue
    End Function
    Public Function dmBulletBullet() As String
        Dim vValue As String
        vValue = 1
        dmBulletBullet = vValue
    End Function
    Public Function dmBulletAlphaUCDot() As String
        Dim vValue As String
        vValue = 2
        dmBulletAlphaUCDot = vValue
    End Function
    Public Function dmBulletArabicDot() As String
        Dim vValue As String
        vValue = 3
        dmBulletArabicDot = vValue
    End Function
    Public Function dmBulletRomanUCDot() As String
        Dim vValue As String
        vValue = 4
        dmBulletRomanUCDot = vValue
    End Function
    ''' <summary>
    ''' Same value as dmBulletRomanUCDot, marking the highest bullet code, so a range from
    ''' dmBulletNone up to this covers all five codes.
    ''' </summary>
    Public Function dmBulletLAST() As String
        Dim vValue As String
        vValue = 4
        dmBulletLAST = vValue
    End Function

   
End Class
End Namespace
