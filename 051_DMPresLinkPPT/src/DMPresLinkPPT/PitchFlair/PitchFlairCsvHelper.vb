' Reads the current shapes, runs them with the given CSV through the response generator, and
' writes the first returned set of inputs back through the updater.
Imports DMPresLinkPPT.PitchFlair.Inputs
Imports DMPresLinkPPT.PitchFlair.Services
Imports DMPresLinkPPT.Utils
Imports BelreVo.Office.Productivity.Core.Clients.PitchFlair

Namespace DMPresLinkPPT.PitchFlair
    Public Module PitchFlairCsvHelper

        Public Sub UpdateFromCsv(ByVal csv As String)
            Dim shapesReader = New PitchFlairShapesReader()
            Dim generator = New PitchFlairResponseGenerator(PitchFlairFactory.CreatePitchFlairClient())
            Dim updater = New PitchFlairContentUpdater(New UndoHelper())

            Dim selectedShapes = shapesReader.ReadShapes()
            ' When no shapes are read, nothing is generated or changed.
            If selectedShapes.HasValue Then
                ' The async generation runs on a thread-pool task and is waited on, so this call
                ' blocks until responses arrive.
                Dim inputInfos As IEnumerable(Of InputInfo) = Task.Run(Async Function() Await generator.GenerateResponsesAsync(selectedShapes.Value.Item1, csv, True)).GetAwaiter().GetResult().First()
                updater.UpdateContent(inputInfos, True)
            End If
        End Sub
    End Module
End Namespace
