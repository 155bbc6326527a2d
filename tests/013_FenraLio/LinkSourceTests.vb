Imports DMLinkLibB
Imports Xunit

''' <summary>
''' A value sent to Excel travels as its source's XML: the receiver reads back the same source
''' (its context, document and the steps that find the value again).
''' </summary>
Public Class LinkSourceTests

    <Fact>
    Public Sub ASourceSentAsXMLIsReadBackWithItsDocumentAndSteps()
        Dim lPublic As New iLinkLibPublic
        lPublic.NewPublic(Nothing)
        Dim lSource = lPublic.NewSource()
        lSource.Context = "Revenue 2020"
        lSource.SourceApp = iLinkLibConst.dmSourceApp.dmSourceAppIE
        lSource.DocDefn.DocLocations = New Collection From {"http://example.test/report.htm"}
        lSource.DocDefn.DocSize = 1200
        Dim lStep As New iStep With {.StepMethod = iLinkLibConst.dmStepMethod.dmElementByTagIdx}
        lStep.Dimensions.Add(New iDimension With {.Name = "Tag", .Value = "TABLE"}, "Tag")
        lSource.AddLMStep(lStep)

        Dim lRead = lPublic.NewSourceFromXML(lSource.EncryptedXML())

        Assert.NotNull(lRead)
        Assert.Equal("Revenue 2020", lRead.Context)
        Assert.Equal(iLinkLibConst.dmSourceApp.dmSourceAppIE, lRead.SourceApp)
        Assert.Equal("http://example.test/report.htm", CStr(lRead.DocDefn.DocLocations(1)))
        Assert.Equal(1200, lRead.DocDefn.DocSize)
        Dim lReadStep As iStep = lRead.LMSteps(1)
        Assert.Equal(CInt(iLinkLibConst.dmStepMethod.dmMethodHTMLElementByTagIdx), lReadStep.StepMethod)
        Assert.Equal("TABLE", CStr(lReadStep.Dimensions("Tag").Value))
    End Sub
End Class
