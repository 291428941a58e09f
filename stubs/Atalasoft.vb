' Stand-in for the commercial Atalasoft imaging and annotation library, compiled in when not on
' Windows (where the real library is not available). Only the members RenleMex uses are provided;
' the TIFF reading/writing is handed to BitMiracle.LibTiff.NET, the annotation data is a plain XMP
' packet of our own design (one element per rectangle).
Imports System.Globalization
Imports System.Text
Imports LT = BitMiracle.LibTiff.Classic

Namespace Global.Atalasoft.Imaging.Codec

    ''' <summary>
    ''' Imitates the Atalasoft codec and annotation types using in-memory data. TiffFile.Read keeps
    ''' the stream's bytes and adds one TiffDirectory for each page LibTiff.NET reaches through
    ''' ReadDirectory; each page's tag list holds at most the XML packet tag. Save throws unless
    ''' Read ran first. It writes the kept bytes back unchanged, then reopens the file in append
    ''' mode. There it rewrites only pages whose packet array is a different object from the one
    ''' read, so an in-place edit of that array is not saved. XmpFormatter writes each
    ''' RectangleAnnotation's bounds and fill colour as one element, using black when there is no
    ''' fill, and ignores outlines and every other annotation type.
    ''' </summary>
    Public Enum TiffCompression
        [Default] = 0
        NoCompression = 1
        Group3Fax = 2
        Group4Fax = 3
        Lzw = 4
        Deflate = 5
    End Enum

    ''' <summary>Holds the chosen compression only; nothing in RenleMex encodes with it.</summary>
    Public Class TiffEncoder
        Public Property Compression As TiffCompression
        Public Sub New(ByVal compression As TiffCompression)
            Me.Compression = compression
        End Sub
    End Class

End Namespace

Namespace Global.Atalasoft.Imaging.Codec.Tiff

    Public Enum TiffTagID
        ImageWidth = 256
        ImageLength = 257
        Compression = 259
        XmlPacket = 700
    End Enum

    Public Class TiffTag
        Public Property ID As TiffTagID
        Public Property Data As Byte()
        Public Sub New(ByVal id As TiffTagID, ByVal data As Byte())
            Me.ID = id
            Me.Data = data
        End Sub
    End Class

    Public Class TiffTagCollection
        Inherits List(Of TiffTag)
        Public Function LookupTag(ByVal id As TiffTagID) As TiffTag
            Return Me.FirstOrDefault(Function(t) t.ID = id)
        End Function
    End Class

    ''' <summary>One page (IFD) of a TIFF file. Only tag 700 (XMP packet) is loaded and written back.</summary>
    Public Class TiffDirectory
        Public ReadOnly Property Tags As New TiffTagCollection
        Friend OriginalXmp As Byte()
    End Class

    Public Class TiffFile
        Public ReadOnly Property Images As New List(Of TiffDirectory)
        Private _bytes As Byte()

        Public Sub Read(ByVal stream As System.IO.Stream)
            Using ms As New MemoryStream()
                stream.CopyTo(ms)
                _bytes = ms.ToArray()
            End Using
            Images.Clear()
            Using t As LT.Tiff = LT.Tiff.ClientOpen("in-memory", "r", New MemoryStream(_bytes), New LT.TiffStream())
                If t Is Nothing Then Throw New IOException("Not a readable TIFF stream.")
                Do
                    Dim page As New TiffDirectory
                    Dim v As LT.FieldValue() = t.GetField(LT.TiffTag.XMLPACKET)
                    If v IsNot Nothing AndAlso v.Length > 1 Then
                        page.OriginalXmp = v(1).GetBytes()
                        page.Tags.Add(New TiffTag(TiffTagID.XmlPacket, page.OriginalXmp))
                    End If
                    Images.Add(page)
                Loop While t.ReadDirectory()
            End Using
        End Sub

        ''' <summary>Writes the TIFF read earlier to path, applying changes to tag 700 page by page.</summary>
        Public Sub Save(ByVal path As String)
            If _bytes Is Nothing Then Throw New InvalidOperationException("Nothing has been read.")
            File.WriteAllBytes(path, _bytes)
            Dim changed As New List(Of Integer)
            For i As Integer = 0 To Images.Count - 1
                Dim tag As TiffTag = Images(i).Tags.LookupTag(TiffTagID.XmlPacket)
                Dim now As Byte() = If(tag Is Nothing, Nothing, tag.Data)
                If now IsNot Images(i).OriginalXmp Then changed.Add(i)
            Next
            If changed.Count = 0 Then Return
            Using t As LT.Tiff = LT.Tiff.Open(path, "a")
                If t Is Nothing Then Throw New IOException("Cannot open " & path & " for update.")
                For Each i As Integer In changed
                    Dim tag As TiffTag = Images(i).Tags.LookupTag(TiffTagID.XmlPacket)
                    ' LibTiff.NET cannot unset a field; an emptied tag 700 is written as a zero-length value.
                    Dim data As Byte() = If(tag Is Nothing OrElse tag.Data Is Nothing, New Byte() {}, tag.Data)
                    If Not t.SetDirectory(CShort(i)) Then Throw New IOException("Page " & i & " not found.")
                    t.SetField(LT.TiffTag.XMLPACKET, data.Length, data)
                    t.RewriteDirectory()
                Next
            End Using
        End Sub
    End Class

End Namespace

Namespace Global.Atalasoft.Annotate

    Public Class AnnotationBrush
        Public Property FillColor As System.Drawing.Color
        Public Sub New(ByVal fillColor As System.Drawing.Color)
            Me.FillColor = fillColor
        End Sub
    End Class

    Public Class AnnotationPen
        Public Property PenColor As System.Drawing.Color
        Public Property Width As Single
        Public Sub New(ByVal penColor As System.Drawing.Color, ByVal width As Single)
            Me.PenColor = penColor
            Me.Width = width
        End Sub
    End Class

End Namespace

Namespace Global.Atalasoft.Annotate.UI

    ''' <summary>Base class of every annotation kept in a layer.</summary>
    Public MustInherit Class AnnotationUI
    End Class

    Public Class RectangleAnnotation
        Inherits AnnotationUI
        Public Property Bounds As System.Drawing.RectangleF
        Public Property Fill As Global.Atalasoft.Annotate.AnnotationBrush
        Public Property Outline As Global.Atalasoft.Annotate.AnnotationPen
        Public Sub New(ByVal bounds As System.Drawing.RectangleF, ByVal fill As Global.Atalasoft.Annotate.AnnotationBrush,
                       ByVal outline As Global.Atalasoft.Annotate.AnnotationPen)
            Me.Bounds = bounds
            Me.Fill = fill
            Me.Outline = outline
        End Sub
    End Class

    Public Class LayerAnnotation
        Inherits AnnotationUI
        Public ReadOnly Property Items As New List(Of AnnotationUI)
    End Class

    Public Class AnnotationController
        Implements IDisposable
        Public ReadOnly Property Layers As New List(Of LayerAnnotation)
        Public Property CurrentLayer As LayerAnnotation

        ''' <summary>Serializes the annotations of all layers.</summary>
        Public Function Save(ByVal formatter As Global.Atalasoft.Annotate.Formatters.XmpFormatter) As Byte()
            Return formatter.Serialize(Layers)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Layers.Clear()
            CurrentLayer = Nothing
        End Sub
    End Class

End Namespace

Namespace Global.Atalasoft.Annotate.Formatters

    ''' <summary>Writes rectangles as a small RDF/XMP document of our own, optionally wrapped as an XMP packet.</summary>
    Public Class XmpFormatter
        Public Property CreateXmpPacket As Boolean

        Public Function Serialize(ByVal layers As IEnumerable(Of Global.Atalasoft.Annotate.UI.LayerAnnotation)) As Byte()
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            Dim sb As New StringBuilder()
            If CreateXmpPacket Then sb.Append("<?xpacket begin=""" & ChrW(&HFEFF) & """ id=""W5M0MpCehiHzreSzNTczkc9d""?>" & vbLf)
            sb.Append("<x:xmpmeta xmlns:x=""adobe:ns:meta/"">" & vbLf)
            sb.Append(" <rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"">" & vbLf)
            sb.Append("  <rdf:Description rdf:about="""" xmlns:redact=""urn:renlemex:redactions:1"">" & vbLf)
            For Each layer In layers
                For Each r In layer.Items.OfType(Of Global.Atalasoft.Annotate.UI.RectangleAnnotation)()
                    Dim c As System.Drawing.Color = If(r.Fill Is Nothing, System.Drawing.Color.Black, r.Fill.FillColor)
                    sb.AppendFormat(inv, "   <redact:rectangle x=""{0}"" y=""{1}"" width=""{2}"" height=""{3}"" fill=""#{4:X2}{5:X2}{6:X2}"" alpha=""{7}""/>",
                                    r.Bounds.X, r.Bounds.Y, r.Bounds.Width, r.Bounds.Height, c.R, c.G, c.B, c.A)
                    sb.Append(vbLf)
                Next
            Next
            sb.Append("  </rdf:Description>" & vbLf & " </rdf:RDF>" & vbLf & "</x:xmpmeta>")
            If CreateXmpPacket Then sb.Append(vbLf & "<?xpacket end=""w""?>")
            Return New UTF8Encoding(False).GetBytes(sb.ToString())
        End Function
    End Class

End Namespace
