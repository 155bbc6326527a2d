' Decides whether copying an Excel range, chart or group as a shape may go ahead when that copy is
' set to use 'printer' style. ValidatePrinterOrPromptUser asks RequiresPrinterValidation whether
' the destination and file type make a printer matter. If they do and no printer is available, it
' hands off to HandleMissingPrinter. That path logs, then refuses outright if the screen fallback
' is prohibited, the call comes from Excel, or silent is set. Otherwise it asks the user, and a
' Yes turns printer mode off for that file type, so later copies of it are affected too.
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT

Module CopyXLShapePrinterValidator

    ''' <summary>
    ''' For the given Destination and File types and the current CopyXLPrinter property,
    ''' returns True if the copy may go ahead, and False if a printer is required but none is installed
    ''' and the user did not choose to continue with the 'screen' view.
    ''' </summary>
    Public Function ValidatePrinterOrPromptUser(
      destType As Integer,
      fileType As Integer,
      isFromXL As Boolean,
      Optional silent As Boolean = False
    ) As Boolean
        ' A destination other than a shape, or a type whose printer setting is off, passes without
        ' any printer check.
        If Not RequiresPrinterValidation(destType, fileType) Then
            Return True
        End If

        If Not mDOM.oDMPPTLib.iPres.CanCopyXLPrinter() Then
            Return HandleMissingPrinter(fileType, isFromXL, silent)
        End If

        Return True
    End Function

    Private Function RequiresPrinterValidation(
      destType As Integer,
      fileType As Integer
    ) As Boolean
        If destType <> DMVBLibB.iVBLibConst2.dmDestDMShape Then
            Return False
        End If

        ' Each of the three Excel types reads its own printer setting; every other file type needs
        ' no validation.
        Select Case fileType
            Case mDOM.oDMVBLib.iConst2.dmSrcFileTypeXLRanges
                Return mPL.CopyWithXLPrinter()
            Case mDOM.oDMVBLib.iConst2.dmSrcFileTypeXLCharts
                Return mPL.CopyWithXLChartPrinter()
            Case mDOM.oDMVBLib.iConst2.dmSrcFileTypeXLGroups
                Return mPL.CopyWithXLGroupPrinter()
            Case Else
                Return False
        End Select
    End Function

    Private Function HandleMissingPrinter(
      fileType As Integer,
      isFromXL As Boolean,
      silent As Boolean
    ) As Boolean
        Dim shapeType = GetShapeTypeNameForLogging(fileType)
        Logger.LogDebug(
          $"Copy {shapeType} with 'printer' style requested but no printer is installed.",
          Nothing, 3
        )

        ' Returning False here skips the prompt, so printer mode stays on and the copy is refused.
        If mPL.ProhibitSayOKXLScreen() OrElse isFromXL Then
            Return False
        End If

        If silent Then
            Return False
        End If

        Return PromptUserToDisablePrinterMode(fileType)
    End Function

    Private Function GetShapeTypeNameForLogging(fileType As Integer) As String
        Select Case fileType
            Case mDOM.oDMVBLib.iConst2.dmSrcFileTypeXLRanges
                Return "table"
            Case mDOM.oDMVBLib.iConst2.dmSrcFileTypeXLCharts
                Return "chart"
            Case mDOM.oDMVBLib.iConst2.dmSrcFileTypeXLGroups
                Return "grouped shape"
            Case Else
                ' HandleMissingPrinter cannot get here, because RequiresPrinterValidation returns
                ' False for any other type.
                Throw New ArgumentException($"Unexpected FileType: {fileType}")
        End Select
    End Function

    Private Function PromptUserToDisablePrinterMode(fileType As Integer) As Boolean
        Dim userChoice = DMVBLibB.iScreen.DMMsgBox(
          "",
          "Cannot copy pictures with 'printer' style because no printer is installed." & vbCrLf &
          "Do you wish to continue, using a picture based on the 'screen' view?",
          vbYesNo,
          mConst.dmPlainCaption()
        )

        ' Any answer other than Yes leaves the setting unchanged and blocks the copy.
        If userChoice <> vbYes Then
            Return False
        End If

        ' With the setting now off, later copies of this type pass RequiresPrinterValidation and
        ' are not prompted again.
        DisablePrinterModeForCurrentFileType(fileType)
        Return True
    End Function

    Private Sub DisablePrinterModeForCurrentFileType(fileType As Integer)
        Select Case fileType
            Case mDOM.oDMVBLib.iConst2.dmSrcFileTypeXLRanges
                mPL.SetCopyWithXLPrinter(False)
            Case mDOM.oDMVBLib.iConst2.dmSrcFileTypeXLCharts
                mPL.SetCopyWithXLChartPrinter(False)
            Case mDOM.oDMVBLib.iConst2.dmSrcFileTypeXLGroups
                mPL.SetCopyWithXLGroupPrinter(False)
            Case Else
                Throw New ArgumentException($"Unexpected FileType: {fileType}")
        End Select
    End Sub

End Module

End Namespace
