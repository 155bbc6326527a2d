''' <summary>
''' Marks an add-in's linked item (a shape or text linked to a source range), so the library's
''' collections and wizards can hold the link items of any add-in.
''' </summary>
Public Interface iLinkItem
End Interface
