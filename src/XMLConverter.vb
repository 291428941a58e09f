' Parses a byte array of XML once, in the constructor, and keeps its top-level elements as a
' queryable sequence in the Elements property for LINQ filtering.
Imports System.Xml.Linq
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Linq
Imports System.Linq.Expressions


Public Class XmlConverter
    Public Property Elements As IQueryable(Of XElement)

    Public Sub New(ByVal xmlItem As Byte())
        _Elements = ToQueryable(xmlItem)

    End Sub
    Private Function ToQueryable(ByVal xmlitem As Byte()) As IQueryable(Of XElement)
        Try
            Dim mstream As New MemoryStream(xmlitem)

            Dim xmreader As XmlReader = Xml.XmlReader.Create(mstream)
            Dim document As XDocument = XDocument.Load(xmreader)
            ' A document's Elements holds only its root element, so this sequence has one item.
            Return document.Elements.AsQueryable.Select(Function(xml) xml)
        Catch
            Throw
        End Try
    End Function
End Class
