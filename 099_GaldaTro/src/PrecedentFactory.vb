Imports GaldaTro.iFormula
Imports EvtaTra.Utilities

Imports System.Globalization
Imports System.Reflection

''' <summary>
''' Builds function precedents from formula pieces. Only CHOOSE, INDEX with MATCH, INDIRECT, OFFSET,
''' VLOOKUP, HLOOKUP and XLOOKUP are recognised.
''' </summary>
Public Class PrecedentFactory
    Private Enum ArrayFunctions
        [CHOOSE]
        [INDEX]
        [INDIRECT]
        [OFFSET]
        [VLOOKUP]
        [HLOOKUP]
        [XLOOKUP]
    End Enum

#Region "Private Variables"
    Private _ExcelApplication As Precedents.ExcelApplicationProxy
#End Region

#Region "Constructors"
    Private Shared _defaultPrecedentFactory As PrecedentFactory

    Private Sub New(excelProxy As Precedents.ExcelApplicationProxy)
        ExcelApplication = excelProxy
    End Sub
#End Region

#Region "Properties"
    Private Property ExcelApplication As Precedents.ExcelApplicationProxy
        Get
            Return _ExcelApplication
        End Get
        Set(value As Precedents.ExcelApplicationProxy)
            _ExcelApplication = value
        End Set
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>Creates the factory, using referential equality for Excel app object</summary>
    Public Shared Function Instance() As PrecedentFactory
        ' Created on the first call and reused afterwards, bound to mDOM.HostApp as it was at that
        ' moment.
        If (_defaultPrecedentFactory Is Nothing) Then
            _defaultPrecedentFactory = Instance(New Precedents.ExcelApplicationProxy(mDOM.HostApp))
        End If
        Return _defaultPrecedentFactory
    End Function

    ''' <summary>Creates the factory, using value equality for Excel app object</summary>
    Friend Shared Function Instance(excelProxy As Precedents.ExcelApplicationProxy) As PrecedentFactory
        ' Each call builds a new factory; the shared default instance is neither used nor
        ' replaced.
        Return New PrecedentFactory(excelProxy)
    End Function

    ''' <summary>
    ''' Maps each resolved precedent to the pieces of the call it came from. Unrecognised or
    ''' unresolvable calls are left out, so callers fall back to Excel's own tracing for them. Keys
    ''' compare by reference.
    ''' </summary>
    Public Function CreateFunctionPrecedents(allFormulaPieces As iFormula.FmlaPiece()) As Dictionary(Of Precedents.FunctionPrecedentBase, List(Of iFormula.FmlaPiece))
        Dim functionPrecedents As New Dictionary(Of Precedents.FunctionPrecedentBase, List(Of iFormula.FmlaPiece))

        Dim scanner As New FunctionPiecesScanner(allFormulaPieces)
        Do While scanner.HasNextFunction
            Dim functionPieces As List(Of iFormula.FmlaPiece) = scanner.NextFunctionPieces()

            'No more function pieces
            If functionPieces.Count() = 0 Then
                ' An empty piece list ends the scan even if HasNextFunction is still True.
                Exit Do
            End If

            'Attempt to create a function precedent; if found, add it to the list of precedents
            Dim functionPrecedent As Precedents.FunctionPrecedentBase
            If TryCreateFunctionPrecedent(functionPieces, functionPrecedent) Then
                functionPrecedents.Add(functionPrecedent, functionPieces)
            End If

        Loop

        Return functionPrecedents
    End Function

    Private Function TryCreateFunctionPrecedent(functionPieces As List(Of iFormula.FmlaPiece), ByRef rFunctionPrecedent As Precedents.FunctionPrecedentBase) As Boolean
        'CONSIDER: This isn't a great structure functionally. There is an odd mix of
        'static and non-static functions in this class. This function and the helper functions
        'underlying it would not function correctly if called simultaneously by different threads.
        'This was an artifact of wanting to make the public interface more like .NET conventions
        'for TryParse and the like.
        Try
            ' The scan never passes an empty list here. A list that does not start with a function
            ' piece is not a precedent.
            If Not functionPieces(0).IsFunction Then
                Return False
            End If

            Dim functionPiece As iFormula.FmlaPiece = functionPieces(0)
            Dim functionName As String = functionPiece.ToTrimmedUpperString()

            rFunctionPrecedent = Nothing

            Select Case functionName
                Case "CHOOSE"
                    rFunctionPrecedent = CreateFunctionPrecedent(Of Precedents.ChooseArrayFunctionPrecedent)(functionPieces)

                Case "INDEX"
                    ' INDEX without MATCH in its indexers leaves rFunctionPrecedent as Nothing, so
                    ' the result is False.
                    If IsIndexWithMatch(functionPieces) Then
                        rFunctionPrecedent = CreateFunctionPrecedent(Of Precedents.IndexAndMatchArrayFunctionPrecedent)(functionPieces)
                    End If

                Case "INDIRECT"
                    rFunctionPrecedent = CreateFunctionPrecedent(Of Precedents.IndirectArrayFunctionPrecedent)(functionPieces)

                Case "OFFSET"
                    rFunctionPrecedent = CreateFunctionPrecedent(Of Precedents.OffsetArrayFunctionPrecedent)(functionPieces)

                Case "VLOOKUP"
                    rFunctionPrecedent = CreateFunctionPrecedent(Of Precedents.VLookupArrayFunctionPrecedent)(functionPieces)

                Case "HLOOKUP"
                    rFunctionPrecedent = CreateFunctionPrecedent(Of Precedents.HLookupArrayFunctionPrecedent)(functionPieces)

                Case "XLOOKUP"
                    rFunctionPrecedent = CreateFunctionPrecedent(Of Precedents.XLookupArrayFunctionPrecedent)(functionPieces)

                Case Else
                    Return False
            End Select

            ' False also when the precedent was built but its Address came back empty.
            Return rFunctionPrecedent IsNot Nothing
        Catch ex As Exception
            Logger.LogError("Error while trying to create function precedent", ex)
        End Try

        Return False
    End Function

    Private Shared Function IsIndexWithMatch(functionPieces As List(Of iFormula.FmlaPiece)) As Boolean
        If functionPieces Is Nothing OrElse functionPieces.Count = 0 Then
            Return False
        End If

        'Must be an INDEX function
        If (functionPieces(0).ToTrimmedUpperString() <> "INDEX") Then
            Return False
        End If

        'Break whole INDEX function into its parameters, and ensure that 
        'there's either one parameter (easy case), or it has a MATCH function
        'in one of its *indexer* parameters.
        'We don't care about the array parameter for precedent purposes (it shouldn't 
        'contribute precedents), so we don't even bother to check for it.
        Dim CopyIndexFunctionPieces As iFormula.FmlaPiece()() = iFormula.FunctionPiecesToParameterPieces(functionPieces, True)
        ' Parameter 0 is the array, 1 the row indexer, 2 the column indexer. With no indexer the
        ' result is False. With three or more parameters, both indexers must be MATCH, so
        ' INDEX(A1:C9, MATCH(...), 2) is rejected.
        If CopyIndexFunctionPieces.Length < 2 Then
            Return False
        ElseIf CopyIndexFunctionPieces.Length = 2 Then
            Return IsMatchFunction(CopyIndexFunctionPieces(1))
        Else
            Return IsMatchFunction(CopyIndexFunctionPieces(1)) AndAlso IsMatchFunction(CopyIndexFunctionPieces(2))
        End If
    End Function

    ''' <summary>
    ''' Skips parentheses and decides on the first other piece: True only if that piece is the MATCH
    ''' function. An empty or parentheses-only parameter gives False, and MATCH nested in another
    ''' function, e.g. IFERROR(MATCH(...)), is not recognised.
    ''' </summary>
    Private Shared Function IsMatchFunction(functionPieces As IEnumerable(Of iFormula.FmlaPiece)) As Boolean
        For Each FmlaPiece As iFormula.FmlaPiece In functionPieces
            'Iterate until we find a function
            If ((Not FmlaPiece.IsOperator) OrElse _
                 (FmlaPiece.ToTrimmedUpperString() <> "(")) Then
                If ((Not FmlaPiece.IsOperator) OrElse _
                    Not (FmlaPiece.ToTrimmedUpperString() = ")")) Then
                    'Find function, return True if it's MATCH
                    If FmlaPiece.IsFunction Then
                        If FmlaPiece.ToTrimmedUpperString() = "MATCH" Then
                            Return True
                        Else
                            'Not a MATCH function, return False
                            Return False
                        End If
                    Else
                        'Not a function, but not a paranthesis either, we've probably reached
                        'the end of the first array parameter, return False
                        Return False
                    End If
                End If
            End If
        Next

        Return False
    End Function
    Private Function CreateFunctionPrecedent(Of T As Precedents.FunctionPrecedentBase)(functionPieces As List(Of iFormula.FmlaPiece)) As Precedents.FunctionPrecedentBase
        Try
            Dim bindingFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
            ' NonPublic reaches the Friend constructors. T must have a constructor taking the
            ' pieces and an ExcelApplicationProxy; otherwise CreateInstance throws, which is
            ' logged and gives Nothing. Reading Address below forces Range to resolve, so creating
            ' a precedent evaluates the formula in Excel.
            Dim RetVar As T = CType(Activator.CreateInstance(GetType(T), bindingFlags, Nothing, {functionPieces, ExcelApplication}, CultureInfo.InvariantCulture), T)
            'If a function precedent is created but it's missing critical information, don't
            'return the precedent to callers. First use case for this logic is ArrayFunctions that 
            'can wind up having no Indexer (e.g CHOOSE(1, SomeNamedRange)). For the sake of not removing
            'without care Excel precedent information in this case, we will just fall back to
            'Excel's tracing logic rather than use our (flawed) precedent tracing logic
            If RetVar Is Nothing OrElse String.IsNullOrEmpty(RetVar.Address) Then
                Return Nothing
            Else
                Return RetVar
            End If
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try

    End Function
#End Region

End Class
