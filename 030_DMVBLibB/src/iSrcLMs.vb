Option Explicit On

Imports EvtaTra.Utilities

Partial Public Class iSrcLMs
    Implements IEnumerable
    ''' <summary>
    ''' Enumerating yields the items of gCollection in the order they were added, so For Each over
    ''' this class follows the stored order.
    ''' </summary>
    Private gCollection As Collection
    Private Const gcSelection As String = "Active Selection"
    Private Const gcXMLSrcLMs As String = "SrcLMs"
    Private Const gcXMLSrcLM As String = "Main"

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return gCollection.GetEnumerator
    End Function


    Private Sub Class_Initialize_Renamed()
        gCollection = New Collection
    End Sub

    ''' <summary>
    ''' Adds a source landmark at the end.
    ''' </summary>
    Public Sub Add(ByVal vSrcLM As iSrcLM)
        gCollection.Add(vSrcLM)
    End Sub

    ''' <summary>
    ''' Adds the landmarks of the XML: an SrcLMs element holding one Main element per landmark
    ''' (as iSrcLM.LoadXML reads it), in their order.
    ''' </summary>
    Public Sub LoadXML(ByVal vXML As String)
        For Each main As Xml.Linq.XElement In Xml.Linq.XElement.Parse(vXML).Elements(gcXMLSrcLM)
            Dim srcLM As New iSrcLM
            srcLM.LoadXML(main)
            Add(srcLM)
        Next
    End Sub
End Class
