Imports BelreVo.Interop.CoiDirector

''' <summary>
''' The COI component interface as this add-in implements it: the director's, plus CallByActionID,
''' through which ProcessCommand hands each action to iGlobal by name.
''' </summary>
Public Interface ICoiComponent
    Inherits BelreVo.Interop.CoiDirector.ICoiComponent

    Function CallByActionID(ByVal vActionID As String, ByVal vTag As String, ByRef rRetVal As Object) As Integer
End Interface
