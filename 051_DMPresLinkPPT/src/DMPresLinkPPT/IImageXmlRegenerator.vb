Namespace DMPresLinkPPT
''' <summary>
''' Interface for the object regenerating the images XML file.
''' </summary>
Public Interface IImageXmlRegenerator
    ''' <summary>
    ''' progressBar is ByRef, so an implementation may replace the caller's reference, not only
    ''' update it.
    ''' </summary>
    Function GetSlideNamesAndRemakeXml(openedPres As Microsoft.Office.Interop.PowerPoint.Presentation, progressMax As Integer, ByRef progressBar As System.Windows.Forms.ProgressBar, xmlFull As String, presDmDateTime As String) As Generic.Dictionary(Of String, String)
End Interface
End Namespace
