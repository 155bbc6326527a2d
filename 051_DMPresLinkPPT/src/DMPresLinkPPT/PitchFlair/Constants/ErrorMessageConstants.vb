' User-facing ReSlide messages for problems with the selection at launch: no shapes selected,
' images selected, or a failure while reading the shapes. Each message is a compile-time constant
' string.
Namespace DMPresLinkPPT.PitchFlair.Constants
Public Module ErrorMessageConstants

    Public Const NoShapesSelectedOnLaunch As String = "You must select at least one shape before using ReSlide."

    Public Const ImagesSelectedOnLaunch As String = "ReSlide currently does not support images. Please change your selection and try again."

    Public Const FailureToReadShapes As String = "ReSlide encountered an error while getting the selected shapes, please try again. If the issue persists, please contact Contoso support."

End Module
End Namespace
