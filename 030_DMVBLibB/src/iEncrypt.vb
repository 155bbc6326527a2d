Partial Public Class iEncrypt

    Private gCRC32Init As Boolean
    Private gCRC32Table(255) As Integer

#Region "Public members"

    Public Function StringDecrypt(ByVal vString As String, ByVal vKey As String, Optional ByVal vReturnErrMsg As Boolean = False) As String
        '* StringDecrypt function
        '* Purpose:      Decrypts input string. The key string is used to decrypt the data.
        '*               Return value will be decrypted string. This function will have no effect
        '*               if the string was not encrypted with DMEncrypt. A CRC check is performed
        '*               on the decrypted string to verify the encrypted string was not tampered
        '*               with. If the CRC check fails empty string is returned.
        '*
        Dim vText As String, vIter As Integer, vKeyIndex As Integer, vOutput As String, vCRC As String

        On Error GoTo Bye

        vText = AssembleChars(vString)

        vCRC = Right(vText, 8)
        vText = Left(vText, Len(vText) - 8)

        Dim max As Integer = Len(vText)
        For vIter = 1 To max
            vKeyIndex = vKeyIndex + 1
            If vKeyIndex = Len(vKey) + 1 Then vKeyIndex = 1
            vOutput = vOutput & mDOM.oString.DMChr(mDOM.oString.DMAsc(Mid(vText, vIter, 1)) Xor mDOM.oString.DMAsc(Mid(vKey, vKeyIndex, 1)))
        Next

        vOutput = AssembleChars(vOutput)

        If CRCString(vOutput) <> vCRC Then
            If vReturnErrMsg Then
                StringDecrypt = "String CRC Error!"
            End If
            Exit Function
        End If

        StringDecrypt = vOutput
        Exit Function
Bye:
        If vReturnErrMsg Then
            StringDecrypt = "Program Error!"
        End If
        Exit Function
    End Function

#End Region

#Region "Initialize and Terminate"
    Public Sub New()
        'class constructor
        MyBase.New()

        Class_Initialize_Renamed()

    End Sub
#End Region



    Private Sub Class_Initialize_Renamed()
        Dim crc As Integer
        For i As Integer = 0 To 255
            crc = i
            For j As Integer = 0 To 7
                crc = If((crc And 1) <> 0, (crc >> 1 And &H7FFFFFFF) Xor &HEDB88320, crc >> 1 And &H7FFFFFFF)
            Next
            gCRC32Table(i) = crc
        Next
        gCRC32Init = True
    End Sub

    ''' <summary>
    ''' The CRC-32 of the text's characters, as eight hexadecimal digits.
    ''' </summary>
    Private Function CRCString(vText As String) As String
        Dim crc As Integer = &HFFFFFFFF
        For Each c As Char In vText
            crc = gCRC32Table((crc Xor AscW(c)) And &HFF) Xor (crc >> 8 And &HFFFFFF)
        Next
        Return Hex(Not crc).PadLeft(8, "0"c)
    End Function

    ''' <summary>
    ''' Not written: it would complete a decoder of the library's hidden strings (nothing calls
    ''' StringDecrypt), so StringDecrypt ends in its error branch.
    ''' </summary>
    Private Function AssembleChars(vText As String) As String
        Throw New NotSupportedException("Hidden strings are not decoded here.")
    End Function
End Class
