Imports EvtaTra.Utilities
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' PresLink's export commands of the Excel menu as the dispatcher (108) runs them: print areas,
''' quick grabs and tables to PowerPoint and Word, and the forms for exporting by name, the standard
''' chart type and the settings. Failures are logged.
''' </summary>
Partial Public Class iGlobal

    Public Sub SheetPrintAreaToPPT()
        SendPrintAreaToPPT(False, False)
    End Sub

    Public Sub SheetPrintAreaToPPTEmb()
        SendPrintAreaToPPT(False, True)
    End Sub

    Public Sub BookPrintAreaToPPT()
        SendPrintAreaToPPT(True, False)
    End Sub

    Public Sub BookPrintAreaToPPTEmb()
        SendPrintAreaToPPT(True, True)
    End Sub

    ''' <summary>
    ''' PowerPoint imports the print areas of the active sheet or of every sheet of the workbook,
    ''' as pictures or embedded.
    ''' </summary>
    Private Sub SendPrintAreaToPPT(vWholeBook As Boolean, vEmbedded As Boolean)
        Using vEvntMgr As GaldaTro.iEventMgr = NewEventMgr()
            Try
                If Not mDOM.TargetAppReady(mDOM.oDMVBLib.iConst(False).dmOfficeAppPPT) Then Exit Sub
                If vWholeBook Then
                    mDOM.CallPPT().ImportBookAreaFromPPA(True, vEmbedded)
                Else
                    mDOM.CallPPT().ImportSheetAreaFromPPA(True, vEmbedded)
                End If
            Catch ex As Exception
                Logger.LogError("Sending the print area to PowerPoint failed.", ex)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Hands the selection (range, chart or group) to PowerPoint as a picture.
    ''' </summary>
    Public Sub QuickGrab()
        Using vEvntMgr As GaldaTro.iEventMgr = NewEventMgr()
            Try
                If mXLDLL.CheckForMultipleWnds() Then
                    DMVBLibB.iScreen.DMMsgBox("", mPL.LocateResultMsg(mXLDLL.LastXLErrLocateResult, mDOM.oDMVBLib.iConst2(False).dmSrcAppTypeXL, False, "", "", False, "", -1, False, False, ""), , mConst.dmPlainCaption())
                    Exit Sub
                End If
                mXLDLL.QuickGrab("", False, False, DMVBLibB.iVBLibConst2.dmDestDMShape, False)
            Catch ex As Exception
                Logger.LogError("QuickGrab failed.", ex)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Hands the selection to Word as a picture.
    ''' </summary>
    Public Sub QuickGrabWord()
        Using vEvntMgr As GaldaTro.iEventMgr = NewEventMgr()
            Try
                mDOM.CallWord().QuickGrabFromXL(New Object() {"", False, False, DMVBLibB.iVBLibConst2.dmDestDMShape, False})
            Catch ex As Exception
                Logger.LogError("QuickGrabWord failed.", ex)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Sends the selected chart to Word as a picture once it passes ShouldExportChart.
    ''' </summary>
    Public Sub SendXLChartToWordAsPicture()
        Using vEvntMgr As GaldaTro.iEventMgr = NewEventMgr()
            Try
                If Not ShouldExportChart(mXLDLL.TargetApplication.Word.ToString()) Then Exit Sub
                mDOM.CallWord().QuickGrabFromXL(New Object() {"", False, False, DMVBLibB.iVBLibConst2.dmDestDMShape, False})
            Catch ex As Exception
                Logger.LogError("SendXLChartToWordAsPicture failed.", ex)
            End Try
        End Using
    End Sub

    Public Sub BuildWordTable()
        Try
            mDOM.CallWord().BuildWordTableCalledFromXL()
        Catch ex As Exception
            Logger.LogError("BuildWordTable failed.", ex)
        End Try
    End Sub

    Public Sub BuildTabbedTable()
        Try
            mDOM.CallWord().BuildTabbedTableCalledFromXL()
        Catch ex As Exception
            Logger.LogError("BuildTabbedTable failed.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' PowerPoint builds an embedded Word table from the selection.
    ''' </summary>
    Public Sub SendToPPTAsWordTable()
        Try
            If Not mDOM.TargetAppReady(mDOM.oDMVBLib.iConst(False).dmOfficeAppPPT) Then Exit Sub
            mDOM.CallPPT().BuildEmbWordTableFromXL()
        Catch ex As Exception
            Logger.LogError("SendToPPTAsWordTable failed.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the chart gallery of the active template (its "PresLink Chart Gallery.xlsx") for
    ''' editing; a template without one is logged.
    ''' </summary>
    Public Sub EditChartGallery()
        Try
            Dim vGallery As String = System.IO.Path.Combine(mDOM.oDMVBLib.iFileLocations(False).PresLinkLocalTemplatesPath, mPL.ActiveTemplateName(), "PresLink Chart Gallery.xlsx")
            If Not System.IO.File.Exists(vGallery) Then
                Logger.LogError("The chart gallery " & vGallery & " is missing.")
                Exit Sub
            End If
            HostApp.Workbooks.Open(vGallery)
        Catch ex As Exception
            Logger.LogError("EditChartGallery failed.", ex)
        End Try
    End Sub

    Public Sub ExportByName()
        Try
            Call New fExportByName(New IntPtr(HostApp.Hwnd)).ShowDialog()
        Catch ex As Exception
            Logger.LogError("ExportByName failed.", ex)
        End Try
    End Sub

    Public Sub PickStandardChartType()
        Try
            Call New fChartType(New IntPtr(HostApp.Hwnd)).ShowDialog()
        Catch ex As Exception
            Logger.LogError("PickStandardChartType failed.", ex)
        End Try
    End Sub

    Public Sub EditSettings()
        Try
            Call New fUserSettings(New IntPtr(HostApp.Hwnd)).ShowDialog()
        Catch ex As Exception
            Logger.LogError("EditSettings failed.", ex)
        End Try
    End Sub

End Class
