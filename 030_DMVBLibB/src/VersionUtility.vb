' Turns Office version strings such as "16.0" into the integer codes of OfficeVersion and answers
' support and comparison questions from them. OfficeVersionToInteger is the single conversion
' path, used by the support check, the registry version string and every Is… helper, so its
' mapping of out-of-range values to Unknown or NextUnreleased decides their answers.
' OfficeVersionsMatch attaches to a running Office application through COM, reads its Version and
' compares it with a code from the caller.
Imports System.Globalization
Imports DMUtilities

Public NotInheritable Class VersionUtility

    Private Sub New()
    End Sub

    Public Shared Function IsOfficeVersionSupported(vAppVersion As String) As Boolean
        Try
            Dim vAppVersionInteger As Integer = OfficeVersionToInteger(vAppVersion)
            ' Unknown (-1) and NextUnreleased (17) both fall outside 14..16, so both give False.
            Return vAppVersionInteger >= OfficeVersion.LowestSupported AndAlso vAppVersionInteger <= OfficeVersion.HighestSupported
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("An error occurred while detecting if the office version is supported.", ex)
            ' If an exception is caught here, the version counts as supported.
            Return True
        End Try
    End Function

    Public Shared Function OfficeVersionToInteger(vAppVersion As String) As Integer
        Try
            ' Parsing uses the invariant culture, so "16.0" works under any locale. CInt rounds,
            ' so "15.6" becomes 16.
            Dim vAppVersionInteger As Integer = CInt(Double.Parse(vAppVersion, CultureInfo.InvariantCulture))
            Select Case vAppVersionInteger
                Case 14
                    Return OfficeVersion.V2010
                Case 15
                    Return OfficeVersion.V2013
                Case 16
                    Return OfficeVersion.V2016
                ' Anything above the highest supported version, such as "20.0", collapses to 17
                ' after a warning.
                Case Is > OfficeVersion.HighestSupported
                    LogUnsupportedOfficeVersion(vAppVersionInteger)
                    Return OfficeVersion.NextUnreleased
                ' Values below 14, such as "12.0", become Unknown after a warning.
                Case Else
                    LogUnsupportedOfficeVersion(vAppVersionInteger)
                    Return OfficeVersion.Unknown
            End Select
        Catch ex As Exception
            ' Unparsable or Nothing input also returns Unknown, but without the warning and
            ' without the exception in the log.
            EvtaTra.Utilities.Logger.LogError("An error occurred while validating the office version.")
            Return OfficeVersion.Unknown
        End Try
    End Function

    ''' <summary>
    ''' Return the office version used for versioning the windows registries
    ''' </summary>
    ''' <param name="vAppVersion">The appVersion property of for example an Excel, Word or PowerPoint Application</param>
    ''' <returns>the windows registry to lookup settings</returns>
    Public Shared Function OfficeVersionToString(vAppVersion As String) As String
        ' Example: "16.0" gives "16.0", "20.0" gives "17.0", and "12.0" or "abc" gives "7.0".
        Dim intVersion As Integer = OfficeVersionToInteger(vAppVersion)

        Try
            ' In the case of a True Unknown, fall back to version 7.0
            If intVersion = OfficeVersion.Unknown Then
                Return "7.0"
            End If

            Return intVersion & ".0"
        Catch vExcept As Exception
            EvtaTra.Utilities.Logger.LogError("Unable to detect the office version that will be used for the Registry.", vExcept)
            Return "7.0"
        End Try
    End Function

    ''' <summary>
    ''' Checks if the office version is supported
    ''' </summary>
    ''' <param name="vAppVersion">the appVersion passed from
    ''' for example Excel, Word or PowerPoint </param>
    Public Shared Sub AssertOfficeVersionIsSupported(vAppVersion As String)
        If Not IsOfficeVersionSupported(vAppVersion) Then
            ' The message carries the raw input string, not the converted code.
            Throw New ApplicationException(String.Format("The following office version is not supported: {0}", vAppVersion))
        End If
    End Sub

    Private Shared Sub LogUnsupportedOfficeVersion(vAppVersion As Integer)
        EvtaTra.Utilities.Logger.LogWarning($"Unsupported Office Version Detected: {vAppVersion}")
    End Sub

    Public Shared Function OfficeVersionsMatch(vSourceVersion As Integer, vApplicationName As String) As Boolean
        Dim vApp As Object = Nothing
        Dim vAppVersion As Integer
        Try
            If vApplicationName = "Microsoft Excel" Then
                ' With one Excel process it binds through GetObject. Otherwise it gets the
                ' application from the window of the single UI process.
                If ExcelUtils.GetProcessCount = 1 Then
                    vApp = GetApplicationObject(vApplicationName)
                Else
                    vApp = ExcelUtils.GetAppFromHwnd(ExcelUtils.GetWindowHandleForSingleUIProcess())
                End If
            Else
                ' Try to get a reference to the existing Microsoft Office application...
                vApp = GetApplicationObject(vApplicationName)
            End If

            If Not vApp Is Nothing Then
                ' Version is read late-bound, then the COM reference is released. If no
                ' application was found, vAppVersion stays 0 and the match is False unless the
                ' source is 0.
                vAppVersion = OfficeVersionToInteger(vApp.Version)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(vApp)
            End If

            Return vSourceVersion = vAppVersion

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            ' On any exception the versions are treated as matching.
            Return True
        End Try
    End Function

    Private Shared Function GetApplicationObject(vApplicationName As String) As Object
        Dim vApplicationLookup As String

        Try

            ' Only the three display names map to ProgIDs, and any other name returns Nothing
            ' without logging.
            Select Case vApplicationName
                Case "Microsoft Excel"
                    vApplicationLookup = "Excel.Application"
                Case "Microsoft PowerPoint"
                    vApplicationLookup = "PowerPoint.Application"
                Case "Microsoft Word"
                    vApplicationLookup = "Word.Application"
                Case Else
                    Return Nothing
            End Select

            ' GetObject with only a class attaches to a running instance, and a failure is logged
            ' and gives Nothing.
            Return GetObject([Class]:=vApplicationLookup)

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    Private Shared Function IsOfficeVersion(vAppVersion As Integer, vVersionToCompareTo As Integer) As Boolean
        ' Exact match after conversion, so "16.5" (rounded to 16) still counts as the V2016 code.
        Return vAppVersion = vVersionToCompareTo
    End Function

    Public Shared Function IsOffice2010(vAppVersion As String) As Boolean
        Dim convertedVersion As Integer = OfficeVersionToInteger(vAppVersion)
        Return IsOfficeVersion(convertedVersion, OfficeVersion.V2010)
    End Function

    Public Shared Function IsOffice2013(vAppVersion As String) As Boolean
        Dim convertedVersion As Integer = OfficeVersionToInteger(vAppVersion)
        Return IsOfficeVersion(convertedVersion, OfficeVersion.V2013)
    End Function

    Public Shared Function IsOffice2016(vAppVersion As String) As Boolean
        Dim convertedVersion As Integer = OfficeVersionToInteger(vAppVersion)
        Return IsOfficeVersion(convertedVersion, OfficeVersion.V2016)
    End Function

    ''' <summary>
    ''' Check if vAppVersion has a version number higher or equal to the version number of vTargetVersion
    ''' </summary>
    Public Shared Function IsOfficeVersionEqualOrNewer(vAppVersion As String, vTargetVersion As Integer) As Boolean
        Dim convertedVersion As Integer = OfficeVersionToInteger(vAppVersion)
        ' Unknown (-1) is below every named code, and NextUnreleased (17) is at or above all of
        ' them, so "20.0" is newer than the V2016 code.
        Return (convertedVersion >= vTargetVersion)
    End Function

    Public Shared Function IsVersionEqualOrNewerThan2010(vAppVersion As String) As Boolean
        Return IsOfficeVersionEqualOrNewer(vAppVersion, OfficeVersion.V2010)
    End Function

    Public Shared Function IsVersionEqualOrNewerThan2013(vAppVersion As String) As Boolean
        Return IsOfficeVersionEqualOrNewer(vAppVersion, OfficeVersion.V2013)
    End Function

    Public Shared Function IsVersionEqualOrNewerThan2016(vAppVersion As String) As Boolean
        Return IsOfficeVersionEqualOrNewer(vAppVersion, OfficeVersion.V2016)
    End Function
End Class
