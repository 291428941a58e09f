' Encodes an XML string as UTF-8 bytes and returns a reader over them through a memory stream.
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math


Public Class XmlUtility
    Public Shared Function GetXmlReader(ByVal xmlDocument As String) As XmlReader
        ' Null or empty input returns Nothing rather than a reader, so callers must check for it.
        If Not String.IsNullOrEmpty(xmlDocument) Then
            Dim binaryData() As Byte = System.Text.Encoding.UTF8.GetBytes(xmlDocument)
            Dim memStream As New MemoryStream(binaryData)
            Dim reader As XmlReader = Xml.XmlReader.Create(memStream)
            Return reader
        End If
        Return Nothing
    End Function

End Class
