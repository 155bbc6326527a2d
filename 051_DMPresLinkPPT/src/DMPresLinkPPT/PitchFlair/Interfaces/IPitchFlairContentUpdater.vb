' Applies a sequence of InputInfo content, with a flag that controls whether the slide is
' duplicated.
Imports System.Collections.Generic

Imports DMPresLinkPPT.PitchFlair.Inputs


Namespace DMPresLinkPPT.PitchFlair.Interfaces
Public Interface IPitchFlairContentUpdater

    Sub UpdateContent(content As IEnumerable(Of InputInfo), shouldDuplicateSlide As Boolean)

End Interface
End Namespace
