' Ties a PowerPoint shape to its source landmark (SrcLM). The type provides an identity test, a
' shared entry point that updates one shape from Excel, an Excel-scoped update wrapper, result
' logging and closing of an embedded Word document. TryUpdateShapeLink runs a fixed order of
' steps: start, check that Excel is running and that the document store grants write access, build
' and load a cLinkItem, locate the source, update, then close the opened sources. Its Finally
' block clears the redo stack and releases Excel on every path. Closing Word uses either the
' document's Close method or the command bar Close control, chosen from a setting or from process
' bitness.
Imports DMPPTLib.mDimbleSettings
Imports EvtaTra
Imports DMVBLibB.iConst2
Imports DMVBLibB.iEnum
Imports System.Web
Imports DMVBLibB.iVBLibConst2
Imports DMVBLIBB
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Runtime.InteropServices.Marshal
Imports EvtaTra.Utilities


Namespace DMPresLinkPPT
    <ProgId("cShapeLink_NET.cShapeLink")>
    Partial Public Class cShapeLink
        Private Const kMODULE_NAME As String = "cShapeLink."

        Public Shape As PowerPoint.Shape
        Public SrcLM As iSrcLM
        Public Allocated As Boolean
        Public SlideIDOverride As Integer
        Public DestType As Integer
        Public OrigPathToRetain As String

        Public Sub New()
            ' Creates a fresh iSrcLM, so SrcLM is set right after construction.
            Class_Initialize_Renamed()
        End Sub

        Private Sub Class_Initialize_Renamed()
            SrcLM = New iSrcLM
        End Sub

        ''' <summary>The slide the linked shape lies on.</summary>
        Public ReadOnly Property Slide As PowerPoint.Slide
            Get
                Return CType(Shape.Parent, PowerPoint.Slide)
            End Get
        End Property

        <DebuggerStepThrough>
        Function IsSameAs(ByVal vShapeLink As cShapeLink) As Object
            Try
                IsSameAs = vShapeLink.Shape.Id = Shape.Id _
                          AndAlso vShapeLink.Slide.SlideIndex = Me.Slide.SlideIndex
            Catch ex As Exception
                IsSameAs = False
            End Try
        End Function

        Private Function GetMetafile() As Boolean
            ' The ExcelStatus lives only for the helper call and is disposed afterwards.
            Using status As New ExcelStatus
                Return GetMetafileHelper(status.ExcelAppReference)
            End Using
        End Function

        Public Shared Function TryUpdateShapeLink(shape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer
            Try
                ' A positive result from Begin is returned unchanged, before Excel or the document
                ' store is checked.
                Dim subResult As Integer = Begin(True)
                If subResult > 0 Then Return subResult
                If Not ExcelIsRunning(False, False) Then Return oDMVBLib.iConst2.dmLocateXLClosed
                If Not DMSCanAccessPres(Nothing, False) Then Return oDMVBLib.iConst2.dmLocateNoDMSWriteAccess
                Dim linkItem As New cLinkItem

                linkItem.InitShapeLink(shape, True)
                linkItem.Load(True)

                Dim srcFiles As New iSrcFiles

                ' Sources opened while locating are collected in srcFiles, so CloseSources can
                ' close them after the update.
                LocateSource(True,
                             srcFiles,
                             linkItem.SrcLM,
                             True,
                             False, False, False, "", False, Nothing, False, Nothing, Nothing, Nothing, Nothing, False, Nothing, True, False)
                ' The locate result is captured before Update, so the return value reports
                ' locating, not the update.
                Dim result As Integer = linkItem.SrcLM.LocateResult

                linkItem.Update(2, iVBLibConst2.dmDestDMShape, linkItem.AdjustRange, True, False, mPL.PreserveNumberFormatting(), False, "", Nothing, Nothing, Nothing, "", False, False)

                CloseSources(srcFiles)
                Return result
            Catch ex As Exception
                Logger.LogError($"An error occured while performing the {NameOf(TryUpdateShapeLink)} operation", ex)
                ' Any exception becomes dmLocateUnknownError for the caller.
                Return oDMVBLib.iConst2.dmLocateUnknownError
            Finally
                ' Runs after every return above, including early ones, so the redo stack is always
                ' cleared and Excel released.
                ClearRedoStack()
                ReleaseOpenXL()
            End Try
        End Function

    Private Sub UpdateFromXLS(ByVal vUpdateType As Integer, _
                               ByVal vShapeType As Integer, _
                               ByVal vAdjustRange As Boolean, _
                               ByVal vResetXLProps As Boolean, _
                               ByVal vStretchPicHeight As Boolean, _
                               ByRef rPreserveNumberFormatting As Integer, _
                               ByRef rCancelled As Boolean, _
                               Optional ByVal vBatch As Boolean = False, _
                               Optional ByVal vSilent As Boolean = False)

        ' The update runs inside one ExcelStatus scope, which is disposed when the helper returns.
        Using status As New ExcelStatus
            UpdateFromXLSHelper(status, vUpdateType, vShapeType, vAdjustRange, vResetXLProps, vStretchPicHeight, rPreserveNumberFormatting, rCancelled, vBatch, vSilent)
        End Using
    End Sub

    Private Sub LogUpdateResult()
        Dim msg As String
        ' Only dmLocateOK counts as success; any other result logs the SrcLM text at debug level
        ' 4.
        If SrcLM.LocateResult = oDMVBLib.iConst2.dmLocateOK Then
            msg = "Update succeeded"
        Else
            msg = "Update failed.  SrcLM: " & SrcLM.ToString
        End If

        Logger.LogDebug(msg, 4)
    End Sub


    Private Sub CloseWordOLE()
        Try
            If DetermineWordDocCloseMethod() = mConst.EmbeddedDocCloseMethod.DocClose Then
                CloseWordViaDocClose()
            Else
                CloseWordViaCommandBars()
            End If

        Catch ex As Exception
			Logger.LogError(ex)
        End Try
    End Sub

    Private Function DetermineWordDocCloseMethod() As mConst.EmbeddedDocCloseMethod
        ' ChooseByBitness is kept if reading the setting throws. For example, a throw leaves
        ' ChooseByBitness, which CloseWordOLE does not treat as DocClose, so it closes via the
        ' command bars.
        Dim closeMethod As mConst.EmbeddedDocCloseMethod = mConst.EmbeddedDocCloseMethod.ChooseByBitness
        Try
            closeMethod = mPL.EmbeddedDocCloseMethod()

			Logger.LogDebug($"Preparing to close embedded Word doc.  Is64Bit={Is64Bit()}, CloseMethodRegValue={closeMethod}")

            ' ChooseByBitness resolves by process size: a 64-bit process (IntPtr.Size 8) uses
            ' DocClose, and a 32-bit process (size 4) uses CommandBarClose.
            If closeMethod = mConst.EmbeddedDocCloseMethod.ChooseByBitness Then
                If Is64Bit() Then
                    closeMethod = mConst.EmbeddedDocCloseMethod.DocClose
                Else
                    closeMethod = mConst.EmbeddedDocCloseMethod.CommandBarClose
                End If
            End If

        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Return closeMethod
    End Function

    Private Function Is64Bit()
        Return (IntPtr.Size = 8)
    End Function

    Private Sub CloseWordViaCommandBars()
        Try
			Logger.LogDebug("Attempting to close embedded Word doc via command bars")

            ' A late-bound lookup on the embedded document's CommandBars for the control with ID
            ' 106, which the error text below names as Close.
            Dim closeBtn As CommandBarButton = Shape.OLEFormat.Object.CommandBars.FindControl(ID:=106)

            ' A missing control becomes an exception, which the Catch below logs rather than
            ' raising.
            If closeBtn Is Nothing Then Throw New ApplicationException("Could not locate CommandBarButton for Close (ID=106)")
            closeBtn.Execute()
			Logger.LogDebug("Finished closing via command bars")

        Catch ex As Exception
            Logger.LogError("Failed to close embedded Word doc via command bars", ex)
        End Try
    End Sub

    Private Sub CloseWordViaDocClose()
        Try
            Logger.LogDebug("Attempting to close embedded Word doc via direct Doc Close")
            ' Adding 0 as the first param typically fixes the weird behavior in Win 8 Office 2010
            Shape.OLEFormat.Object.Close(0)
            Logger.LogDebug("Finished closing via direct Doc Close")
        Catch ex As Exception
            Logger.LogError("Failed to close embedded Word doc via direct Doc Close", ex)
        End Try
    End Sub

    End Class

End Namespace
