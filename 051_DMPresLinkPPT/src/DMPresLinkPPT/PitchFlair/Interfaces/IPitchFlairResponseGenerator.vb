' Asynchronously produces responses for shape data and new text content. The nested result holds
' one InputInfo sequence per response, which matches the content updater's input type. A flag can
' restrict the size, and an optional token cancels the work.
Imports System.Collections.Generic
Imports System.Threading
Imports System.Threading.Tasks

Imports DMPresLinkPPT.PitchFlair.Inputs
Imports BelreVo.Office.Productivity.Core.Clients.PitchFlair.Models


Namespace DMPresLinkPPT.PitchFlair.Interfaces
Public Interface IPitchFlairResponseGenerator

    Function GenerateResponsesAsync(shapeDataCollection As IEnumerable(Of ShapeData), newContent As String, shouldRestrictSize As Boolean, Optional cancellationToken As CancellationToken = Nothing) As Task(Of IEnumerable(Of IEnumerable(Of InputInfo)))

End Interface
End Namespace
