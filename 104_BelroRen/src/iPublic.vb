''' <summary>
''' Adds no members; all behaviour comes from EvtaTra.ProductBase.
''' </summary>
Public Class iPublic : Inherits EvtaTra.ProductBase

End Class
