Partial Public Class iEncrypt2

    Private gKey() As Byte   'the key
    Private gKeyLen As Integer
    Private gKeyValue As String    'encryption key

    Private Const METADATA_PREFIX As String = "BDFAC6A5-D43C-4efd-A32B-1B871E0ADFD4"

    Private Function DMDecodeOldString(ByVal vText As String, Optional ByVal vKey As String = "", Optional ByVal vUnicodeReadable As Boolean = False) As String
        'old decoding function; we keep here for backward compadility
        'This should never be used for new things
        Dim lByteArr() As Byte, ltext As String
        If vUnicodeReadable Then
            lByteArr = System.Text.Encoding.GetEncoding(1252).GetBytes(vText)
        Else
            lByteArr = System.Text.UnicodeEncoding.Unicode.GetBytes(vText)
        End If

        DMDecodeByteArray(lByteArr, vKey)

        ltext = System.Text.Encoding.GetEncoding(1252).GetString(lByteArr)

        DMDecodeOldString = ltext
    End Function

    Public Sub DMDecodeByteArray(ByRef rByteArray() As Byte, Optional ByVal vKey As String = "")
        If Len(vKey) > 0 Then
            Me.Key = vKey
        End If
        Dim i As Integer
        Dim j As Integer
        Dim lUpper As Integer = UBound(rByteArray) + 1
        For i = 0 To lUpper - 2 Step 2
            j = i / 2
            rByteArray(j) = Val("&H" & Chr(rByteArray(i)) & Chr(rByteArray(i + 1)))
            rByteArray(j) = rByteArray(j) Xor gKey(i Mod gKeyLen)
        Next i

        ReDim Preserve rByteArray(lUpper / 2 - 1)
    End Sub


    ''' <summary>
    ''' The key the link data is encoded with: its characters' bytes are applied in turn.
    ''' </summary>
    Public Property Key As String
        Get
            Return gKeyValue
        End Get
        Set(value As String)
            gKeyValue = value
            gKey = System.Text.Encoding.GetEncoding(1252).GetBytes(value)
            gKeyLen = gKey.Length
        End Set
    End Property

    ''' <summary>
    ''' Decodes text that DM encoded with the key (the hex form of its bytes).
    ''' </summary>
    Public Function DMDecodeString(ByVal vText As String, Optional ByVal vKey As String = "") As String
        Return DMDecodeOldString(vText, vKey, True)
    End Function
End Class
