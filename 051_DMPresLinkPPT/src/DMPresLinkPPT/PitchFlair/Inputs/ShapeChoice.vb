' Carries two flags for picking shapes: whether a shape must hold text, fixed when built, and
' whether it must be selected, which stays settable.
Namespace DMPresLinkPPT.PitchFlair.Inputs
	Public Class ShapeChoice
		Public ReadOnly Property MustHaveText As Boolean
		Public Property MustBeSelected As Boolean
		
		Public Sub New(Optional ByVal mustHaveText As Boolean = False, _
		               Optional ByVal mustBeSelected As Boolean = True)
			' Writes the backing field because MustHaveText has no setter.
			_MustHaveText = mustHaveText
			_MustBeSelected = mustBeSelected
		End Sub
	End Class
End Namespace
