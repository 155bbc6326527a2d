' Feature names for three slide assistant features: the content selector, strip profiles and
' standard slides. Each name is a constant string.
Namespace DMPresLinkPPT.SmartComponent.Constants
Public Module SlideAssistantConstants

    Public Const ContentSelectorFeatureName As String = "SlideAssistantContentSelector"

    Public Const StripProfilesFeatureName As String = "SlideAssistantStripProfiles"

    Public Const StandardSlidesFeatureName As String = "SlideAssistantStandardSlides"

End Module
End Namespace
