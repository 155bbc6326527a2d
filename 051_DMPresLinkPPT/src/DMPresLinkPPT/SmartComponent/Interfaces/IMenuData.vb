Imports System.Collections.Generic

Imports BelreVo.Utilities.Office.SmartComponent

Imports Microsoft.Office.Interop.PowerPoint


Namespace DMPresLinkPPT.SmartComponent.Interfaces
''' <summary>
''' Interface for retrieving and building menu data groupings
''' </summary>
Public Interface IMenuData
    ''' <summary>
    ''' Returns menu entries grouped under string keys, one list per key.
    ''' </summary>
    Function GetSmartComponentGroup(shape As Microsoft.Office.Interop.PowerPoint.Shape) As System.Collections.Generic.IDictionary(Of String, System.Collections.Generic.List(Of MenuInfo))
End Interface
End Namespace
