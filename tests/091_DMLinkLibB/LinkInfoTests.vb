Imports DMLinkLibB
Imports Xunit

''' <summary>
''' A linked item keeps its link info (full text, comments) on the host's item, and reads it back.
''' </summary>
Public Class LinkInfoTests

    ''' <summary>The host's item a linked item points at: it holds the stored link info.</summary>
    Public Class HostItem
        ''' <summary>
        ''' This receives the XML that the linked item writes, such as after AddComment, and is what
        ''' LoadFromXMLStr reads back.
        ''' </summary>
        Public Property LinkInfo As String
        ''' <summary>
        ''' This is the text that FullItemText(True) returns for the item.
        ''' </summary>
        Public Property Text As String
    End Class

    <Fact>
    Public Sub ACommentAddedIsStoredOnTheHostItemAndReadBack()
        Dim host As New HostItem With {.Text = "Revenue 1,234"}
        Dim item As New iLinkedItem With {.AppLinkedItem = host}
        Assert.Equal("Revenue 1,234", item.FullItemText(True))

        ' The comment is written into host.LinkInfo. A new item loaded from that string alone
        ' recovers both the text and the comment.
        item.AddComment("checked against the filing")

        Dim reread As New iLinkedItem
        Assert.True(reread.LoadFromXMLStr(host.LinkInfo))
        ' The item has no host, so FullItemText(False) gives the text stored in the loaded XML.
        Assert.Equal("Revenue 1,234", reread.FullItemText(False))
        Assert.Equal("checked against the filing", Assert.Single(reread.Comments).Content)
    End Sub

    <Fact>
    Public Sub ADocumentDefinitionIsReadWithItsLocations()
        ' The two L elements are kept in order. DocLocations is 1-based, so item 2 is the second
        ' path.
        Dim xml = "<Data vendor=""BelreVo"" XMLVersion=""C591227E-C126-49DE-B816-0EB840665770"">" &
                  "<DocDefn FriendlyName=""Q3 deck"" DocSize=""42"" COrder=""3"" IsPtr=""True"">" &
                  "<DocLocations><L>C:\Decks\Q3.pptx</L><L>D:\Old\Q3.pptx</L></DocLocations></DocDefn></Data>"
        Dim defn As New iDocDefn

        ' DocSize "42" is read as a number and IsPtr="True" becomes IsPointer; COrder is not
        ' checked.
        Assert.True(defn.LoadFromXMLStr(xml))

        Assert.Equal("Q3 deck", defn.FriendlyName)
        Assert.Equal(42, defn.DocSize)
        Assert.True(defn.IsPointer)
        Assert.Equal(2, defn.DocLocations.Count)
        Assert.Equal("D:\Old\Q3.pptx", defn.DocLocations(2))
    End Sub

    <Fact>
    Public Sub XmlOfAnotherVendorIsNoDocumentDefinition()
        ' Only the vendor attribute differs from the accepted XML, and that alone makes
        ' LoadFromXMLStr return False.
        Assert.False(New iDocDefn().LoadFromXMLStr("<Data vendor=""Other"" XMLVersion=""C591227E-C126-49DE-B816-0EB840665770""><DocDefn /></Data>"))
    End Sub
End Class
