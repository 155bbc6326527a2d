Imports System.Diagnostics.CodeAnalysis
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Win32
Imports EvtaTra.Utilities
Imports DMVBLibB

''' <summary>
''' Swaps the active printer to an installed virtual printer and later puts the saved printer
''' and page breaks back.
''' </summary>
Public Module SwitchPrinter

    Private Const PrinterImgWriter As String = "Microsoft Office Document Image Writer"
    Private Const PrinterXpsWriter As String = "Microsoft XPS Document Writer"

    Private Const NetworkUserDevicesRegKey As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Devices"

    Private _originalPrinter As String
    'Holds original page breaks to be restored since switching the printer can reset them
    Private ReadOnly _originalPageBreaks As New Dictionary(Of String, PageBreakRestorer)
    'Set _inBatch to True when doing many reports, this will prevent switching printers
    Private _inBatch As Boolean
    'Don't switch printers if we are already using the virtual printer.
    Private _usingVirtualPrinter As Boolean

    <SuppressMessage("Microsoft.Portability", "CA1903:UseOnlyApiFromTargetedFramework")>
    Public Sub SwitchPrinterIfNeeded()
        Try
            'If we are already using a virtual printer just exit
            If _usingVirtualPrinter Then Return

            Dim virtualPrinter As Object = GetVirtualPrinter()
            ' GetVirtualPrinter returns "" when there is no usable printer, so the switch is
            ' skipped.
            If Not String.IsNullOrEmpty(virtualPrinter) AndAlso
               HostApp.ActivePrinter <> virtualPrinter Then

                ' Breaks must be captured before ActivePrinter changes, because the change
                ' itself can reset them.
                PopulatePageBreakWorkbooks()
                _originalPrinter = HostApp.ActivePrinter
                HostApp.ActivePrinter = virtualPrinter

                _usingVirtualPrinter = True
            End If
        Catch ex As Exception
            ' With no saved printer, RestorePrinterIfNeeded only logs and leaves the printer
            ' alone.
            _originalPrinter = Nothing
            Logger.LogError("Failed to switch the active printer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' While set, RestorePrinterIfNeeded does nothing, so several reports share one switch.
    ''' </summary>
    Public Sub StartSwitchPrinterBatch()
        _inBatch = True
    End Sub

    Public Sub EndSwitchPrinterBatch()
        ' Must be cleared before the restore call, which skips while in batch.
        _inBatch = False
        RestorePrinterIfNeeded()
    End Sub


    ''' <summary>
    ''' Returns "" when neither printer is installed or the full name is already active.
    ''' </summary>
    Private Function GetVirtualPrinter() As String
        Dim virtualPrinter As String

        ' XPS is preferred; Image Writer is the fallback.
        If IsPrinterAvailable(PrinterXpsWriter) Then
            virtualPrinter = PrinterXpsWriter
        ElseIf IsPrinterAvailable(PrinterImgWriter) Then
            virtualPrinter = PrinterImgWriter
        End If

        If String.IsNullOrEmpty(virtualPrinter) Then
            Logger.LogError("Unable to find Microsoft's XPS printer or Image Writer printer in the list of installed printers. Active printer will not be changed.")
            Return ""
        End If

        'The virtual printer on the network may need to be assigned to a network server.
        'If it exists on the printer list, then find it's port number.
        'The ActivePrinter name won't work without this number at the end.

        'If we do this: Application.ActivePrinter = "Microsoft XPS Document Writer", then it will throw an error.  It has to be this format: "Microsoft XPS Document Writer on Ne20:"
        'Open registry at: HKEY_CURRENT_USER\Software\Microsoft\Windows NT\CurrentVersion\Devices
        'Find corresponding printer name

        Dim printerPrefix As String = iRegistry.GetValue(DMUtilities.Win.HKEY_CURRENT_USER.ToInt32, NetworkUserDevicesRegKey, virtualPrinter)
        ' Keeps the port after the first comma: "winspool,Ne20:" gives "Ne20:". With no comma,
        ' IndexOf gives -1, so the whole value is kept.
        printerPrefix = printerPrefix.Substring(printerPrefix.IndexOf(",", StringComparison.Ordinal) + 1)

        virtualPrinter = String.Format("{0} on {1}", virtualPrinter, printerPrefix)

        If String.IsNullOrEmpty(virtualPrinter) _
        OrElse HostApp.ActivePrinter = virtualPrinter Then

            Logger.LogError("Unable to get port number for virtual printer. Active printer will not be changed.")
            Return ""
        End If

        Return virtualPrinter
    End Function

    Private Sub PopulatePageBreakWorkbooks()
        Dim workbookName As String

        Try
            ' Each switch starts fresh, and Add cannot collide with an earlier capture.
            _originalPageBreaks.Clear()

            For Each wkb As Excel.Workbook In HostApp.Workbooks
                ' A workbook that fails is skipped; the others are still captured.
                Try
                    workbookName = wkb.Name
                    _originalPageBreaks.Add(workbookName, New PageBreakRestorer(wkb))
                Catch ex As Exception
                    Logger.LogError(String.Format("Could not save page break data for {0}", workbookName), ex)
                End Try
            Next

        Catch ex As Exception
            Logger.LogError("Failed to populate page break data", ex)
        End Try
    End Sub

    Private Sub RestorePageBreakWorkbooks()
        Dim workbookName As String

        Try
            If _originalPageBreaks.Count = 0 Then Return

            For Each wkb As Excel.Workbook In HostApp.Workbooks
                Try
                    workbookName = wkb.Name

                    Dim row As PageBreakRestorer
                    ' Matching is by workbook name; workbooks opened after the capture are
                    ' left as they are.
                    If _originalPageBreaks.TryGetValue(workbookName, row) Then
                        row.RestorePageBreakWorksheets()
                    End If

                Catch ex As Exception
                    Logger.LogError(String.Format("Could not restore page break data for {0}", workbookName), ex)
                End Try
            Next

            ' Cleared so a later switch starts from a new capture.
            _originalPageBreaks.Clear()

        Catch ex As Exception
            Logger.LogError("Failed to restore workbook page breaks", ex)
        End Try
    End Sub

    Private Function IsPrinterAvailable(ByVal vPrinterName As String) As Boolean

        Try
            ' Any failure counts as the printer not being installed.
            Dim availablePrinters As Collection = oDMVBLib.iWinAPI.AvailablePrinters()

            'Get list of available printers

            If availablePrinters Is Nothing OrElse availablePrinters.Count = 0 Then Return False

            For Each printer In availablePrinters
                If printer = vPrinterName Then Return True
            Next

            Return False

        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try

    End Function

    Public Sub RestorePrinterIfNeeded()
        Try
            If Not _inBatch Then
                If String.IsNullOrEmpty(_originalPrinter) Then
                    Logger.LogDebug("Original printer was not saved so it will not be restored")

                Else 'Only want to mess with printer if needed
                    ' The printer goes back first, since changing it can reset breaks again.
                    RestorePrinter()
                    RestorePageBreakWorkbooks()
                End If
            End If

        Catch ex As Exception
            Logger.LogError("Failed to restore printer", ex)
        End Try
    End Sub

    Private Sub RestorePrinter()
        Try
            HostApp.ActivePrinter = _originalPrinter
            ' Cleared only when the assignment succeeds.
            _usingVirtualPrinter = False
        Catch ex As Exception
            Logger.LogError(String.Format("Failed to restore the original printer {0}", _originalPrinter), ex)
        Finally
            ' Always cleared, so a repeated restore only logs.
            _originalPrinter = Nothing
        End Try
    End Sub

End Module
