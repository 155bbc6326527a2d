' Converts dates and numbers to and from text under a given locale through the Windows
' VariantChangeTypeEx call. The public conversions all go through VariantChangeTypeExC, which
' turns a nonzero result code into a Visual Basic error with a readable description. Each caller
' logs that error unless it is a type mismatch, then raises it again, so conversion failures still
' reach its own caller. TryVariantChangeTypeExC instead reports failure by returning False.
Imports DMUtilities
Imports EvtaTra.Utilities

Partial Public Class iIntl

    ''' <summary>
    ''' LCID 1033 is English (United States), so numbers written with it use a period as the decimal
    ''' separator.
    ''' </summary>
    Const kLCID_USA As Integer = 1033

    ''' <summary>
    ''' The locale VariantChangeTypeExC falls back to when no LCID is passed.
    ''' </summary>
    Const kLCID_NEUTRAL As Integer = 1024

    ''' <summary>
    ''' Visual Basic's Type mismatch error; bad input text raises it routinely, so the handlers skip
    ''' logging it.
    ''' </summary>
    Const kERR_TYPE_MISMATCH As Integer = 13

    Const kPREFERRED_NUMBERSTYLE As System.Globalization.NumberStyles = System.Globalization.NumberStyles.Currency
    Public Shared Function LocalStringToDate(ByVal vText As String) As DateTime

        On Error GoTo Handler

        LocalStringToDate = VariantChangeTypeExC(vText, Microsoft.VisualBasic.VariantType.Date, iIntl.GetCurrentLocaleID())

        Exit Function

Handler:
        ' Errors are raised again with the same number and text, so the caller must handle a
        ' failed parse of vText.
        If Err.Number <> kERR_TYPE_MISMATCH Then _
            Logger.LogError(Err.Description, ex:=Nothing)
        Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)

    End Function

    ''' <summary>
    ''' Same parse, but in the locale vLCID rather than the current culture's.
    ''' </summary>
    Public Shared Function LocalStringToDate(ByVal vText As String, ByVal vLCID As Integer) As DateTime

        On Error GoTo Handler

        LocalStringToDate = VariantChangeTypeExC(vText, Microsoft.VisualBasic.VariantType.Date, vLCID)

        Exit Function

Handler:
        If Err.Number <> kERR_TYPE_MISMATCH Then _
            Logger.LogError(Err.Description, ex:=Nothing)
        Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)

    End Function

    Public Function NumericToUSString(ByVal vNumber As Double) As String

        On Error GoTo Handler

        ' For example, 1.5 becomes "1.5" whatever the user's culture.
        NumericToUSString = VariantChangeTypeExC(vNumber, Microsoft.VisualBasic.VariantType.String, kLCID_USA)

        Exit Function

Handler:
        If Err.Number <> kERR_TYPE_MISMATCH Then _
            Logger.LogError(Err.Description, ex:=Nothing)
        Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)

    End Function

    Public Function NumericToLocalString(ByVal vNumber As Double) As String

        On Error GoTo Handler

        ' Uses the current culture, so under a culture with a comma decimal separator 1.5 becomes
        ' "1,5".
        NumericToLocalString = VariantChangeTypeExC(vNumber, Microsoft.VisualBasic.VariantType.String, GetCurrentLocaleID(), 4)

        Exit Function

Handler:
        If Err.Number <> kERR_TYPE_MISMATCH Then _
            Logger.LogError(Err.Description, ex:=Nothing)
        Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)

    End Function

    Private Shared Function VariantChangeTypeExC(ByRef pvIn As Object, ByRef vt As Microsoft.VisualBasic.VariantType, Optional ByRef LCID As Integer = kLCID_NEUTRAL, Optional ByRef wFlags As Integer = 0) As Object

        On Error GoTo Handler

        Dim lRetVal As Integer
        Dim pvOut As Object = Nothing

        lRetVal = Win.VariantChangeTypeEx(pvOut, pvIn, LCID, wFlags, vt)

        If lRetVal = 0 Then
            VariantChangeTypeExC = pvOut
            Exit Function
        Else
            ' With On Error active this jumps to Handler, which adds a description before raising
            ' the error again.
            Err.Raise(lRetVal)
        End If

        Exit Function

Handler:

        ' Codes not listed keep whatever description Err already has.
        Select Case Err.Number
            Case DMUtilities.Win.DISP_E_TYPEMISMATCH 'The argument could not be coerced to the specified type.
                Err.Description = "The argument could not be coerced to the specified type."
            Case DMUtilities.Win.E_INVALIDARG 'One of the arguments is invalid.
                Err.Description = "One of the arguments is invalid."
            Case DMUtilities.Win.E_OUTOFMEMORY 'Memory could not be allocated for the conversion.
                Err.Description = "Memory could not be allocated for the conversion."
            Case DMUtilities.Win.DISP_E_BADVARTYPE
                Err.Description = "The variant type specified is not a valid type of variant (vt=" & CStr(vt) & ")"
            Case DMUtilities.Win.DISP_E_OVERFLOW
                Err.Description = "The data in pvIn does not fit in the destination type."
        End Select

        Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)

    End Function

    ''' <summary>
    ''' Returns False on a nonzero result or a logged exception, leaving convertedResult untouched.
    ''' </summary>
    Private Shared Function TryVariantChangeTypeExC(ByRef pvIn As Object, ByRef vt As Microsoft.VisualBasic.VariantType,
            ByRef LCID As Integer, ByRef wFlags As Integer, ByRef convertedResult As Object) As Boolean
        Try

            Dim lRetVal As Integer
            Dim pvOut As Object = Nothing

            lRetVal = Win.VariantChangeTypeEx(pvOut, pvIn, LCID, wFlags, vt)

            If lRetVal = 0 Then
                convertedResult = pvOut
                Return True
            End If


        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Return False
    End Function

    Public Class RegionStateSaver
        Inherits StateHandler

        ''' <summary>
        ''' Each call makes a fresh iDMState and hands it back for the caller to dispose.
        ''' </summary>
        Public Overrides Function PushState() As IDisposable
            Return New iDMState()
        End Function

    End Class


    ''' <summary>
    ''' The locale id of the user's culture, which local strings are read and written in.
    ''' </summary>
    Public Shared Function GetCurrentLocaleID() As Integer
        Return System.Globalization.CultureInfo.CurrentCulture.LCID
    End Function
End Class
