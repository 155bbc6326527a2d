' Tools for applying bullet styles and print options in PowerPoint. They check that a shape has
' text paragraphs, record paragraph font sizes, wrap an indent level onto a 1-based style
' collection, test keys in a VB Collection and apply default print options to every open
' presentation. Errors are logged rather than raised, so the functions return Nothing or False, or
' set a message, on failure.
Imports System.Runtime.InteropServices
Imports DMPPTLib
Imports EvtaTra.Utilities
Imports EvtaTra.OLDialogs
Imports DMLinkLib
Imports DMPresLinkPPT.iLogger.Keys
Imports DMPresLinkPPT.taskpanes
Imports DMPresLinkPPT.TemplateManagers
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Logger = EvtaTra.Utilities.Logger

Namespace DMPresLinkPPT
Friend Module mTools

    ''' <summary>
    ''' Returns True only when the shape exists and its text frame has at least one paragraph. In
    ''' every other case, including a COM error, rErrorMessage is set and the result is Nothing.
    ''' </summary>
    Private Function IsValidShapeToApplyBullet(ByVal vShape As PowerPoint.Shape, _
                                                  ByRef rErrorMessage As String) As Object
        On Error GoTo ErrHandler

        If vShape Is Nothing Then
            rErrorMessage = "Can't apply bullet style when target shape is nothing."
            Exit Function
        End If

        If vShape.TextFrame.TextRange.Paragraphs(-1, -1).Count = 0 Then
            rErrorMessage = "Please select a valid shape to apply selected custom bulleting format."
            Exit Function
        End If

        Return True

ErrHandler:
        rErrorMessage = "Please select a valid shape to apply selected custom bulleting format."

    End Function

    ''' <summary>
    ''' Maps each loop index to the font size of the text range starting at that paragraph. Any
    ''' failure is logged and Nothing is returned.
    ''' </summary>
    Function GetFontInformationForTextInBullets(ByVal vShape As PowerPoint.Shape) As Dictionary(Of Integer, Integer)

        Try

            Dim mTargetParaFontSizes As New Dictionary(Of Integer, Integer)
            Dim i As Integer
            For i = 0 To vShape.TextFrame.TextRange.Paragraphs(-1, -1).Count

                Dim lPara As PowerPoint.TextRange = vShape.TextFrame.TextRange.Paragraphs(i, -1)
                mTargetParaFontSizes.Add(i, lPara.Font.Size)
            Next i
            Return mTargetParaFontSizes

        Catch ex As Exception
            Logger.LogError("Unable to get font information from bullets", ex)
            Return Nothing
        End Try
    End Function


    Private Function GetSafeIndentIndex(ByVal vTargetIndentLevel As Integer, _
                                        ByVal vBulletStyleCollection As Collection) As Integer

        ' Example with 3 styles: level 4 gives 1, and level 3 gives 0, which becomes 3, so results
        ' stay within 1..Count. An empty collection throws DivideByZeroException.
        Dim lIndex As Integer = vTargetIndentLevel Mod vBulletStyleCollection.Count
        If lIndex = 0 Then
            lIndex = vBulletStyleCollection.Count
        End If

        Return lIndex
    End Function

    Public Function KeyExists(ByVal vCollection As Collection, ByVal vKey As String) As Boolean

        ' Returns False when the key is absent, or when the lookup throws, after logging.
        Try
            If vCollection.Contains(vKey) Then Return True
        Catch ex As Exception
            Logger.LogError(ex.Message, 4)
        End Try

    End Function

    Private Structure PicInfo
        Dim Path As String
        Dim Top As Single
        Dim Left_Renamed As Single
    End Structure

    Public Sub SetPrintOptionsForEveryPres(Optional ByVal vApplyHidden As Boolean = False, _
                             Optional ByVal vApplyCurrent As Boolean = False)

        On Error GoTo ErrHandler

        ' With both flags off nothing is applied. Otherwise each open presentation gets the
        ' defaults, and an error jumps to the handler, skipping the remaining presentations.
        If vApplyCurrent = False And vApplyHidden = False Then
            Logger.LogWarning("No options to apply.")
            Exit Sub
        Else
            For Each lPres As PowerPoint.Presentation In HostApp.Presentations
                ApplyDefaultPrintOptions(lPres, vApplyHidden, vApplyCurrent)
            Next
        End If

        Exit Sub

ErrHandler:
        Logger.LogError(Err.Description)

    End Sub
End Module
End Namespace
