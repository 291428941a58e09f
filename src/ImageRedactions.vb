Imports Atalasoft
Imports ConversionStorage.BLL
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Metadata
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Imaging.Codec.Tiff
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Annotate.Layers
Imports Atalasoft.Annotate.Formatters
Imports System.Drawing
Public Class ImageRedactions

    ''' <summary>
    ''' Writes the rectangles as black annotations into the first page's tag 700 and saves over the
    ''' same file. An empty list leaves the file untouched.
    ''' </summary>
    Public Sub EmbedRedactions(ByVal filename As String, ByVal rectList As List(Of Rectangle))
        Dim controller As New AnnotationController
        ' Add a rectangle annotation to the controller.
        Dim rectAnn As RectangleAnnotation
        Dim annbrush As New AnnotationBrush(Color.Black)
        Dim formatter As New XmpFormatter
        formatter.CreateXmpPacket = True
        ' If the controller has no layers, add one.
        If controller.Layers.Count = 0 Then
            controller.Layers.Add(New LayerAnnotation())
        End If

        ' If the controller has no current layer, set it to the first layer.
        If controller.CurrentLayer Is Nothing Then
            controller.CurrentLayer = controller.Layers(0)
        End If
        For Each recta As Rectangle In rectList
            rectAnn = New RectangleAnnotation(recta, annbrush, Nothing)
            ' Add the rectangle to the current layer.
            controller.CurrentLayer.Items.Add(rectAnn)
        Next
        If controller.CurrentLayer.Items.Count > 0 Then
            Dim dataArray As Byte()

            Dim atalaTiff As New TiffFile
            Using fileStream As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.ReadWrite)
                ' Create a BinaryReader object to acess the binary data
                Using imageData As New System.IO.BinaryReader(fileStream)
                    ' The whole file is read and its handle closed before saving, so Save can
                    ' overwrite the same path. CInt throws for files over 2 GB.
                    dataArray = imageData.ReadBytes(CInt(fileStream.Length))
                End Using

            End Using

            ' Create a memory stream over the bytes of the file.
            Dim memoryStream As New System.IO.MemoryStream(dataArray)
            ' Read the Tiff file from the stream.
            atalaTiff.Read(memoryStream)

            ' Get the Tag Used for Annotations.
            Dim tagId As TiffTagID = CType(700, TiffTagID)
            ' Only the first image gets the annotations; later pages keep their tags.
            Dim tag As TiffTag = atalaTiff.Images(0).Tags.LookupTag(tagId)
            ' Check to see if the Tag already exists.
            If tag IsNot Nothing Then
                ' Any existing tag is dropped, so earlier annotations are replaced by this list,
                ' not merged with it.
                atalaTiff.Images(0).Tags.Remove(tag)
            End If
            tag = New TiffTag(tagId, controller.Save(formatter))
            atalaTiff.Images(0).Tags.Add(tag)

            atalaTiff.Save(filename)
        End If
        controller.Dispose()
    End Sub

End Class
