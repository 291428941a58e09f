Imports System.Net
Imports BitMiracle.LibTiff.Classic

''' <summary>
''' The images step after its read of the blob: ConvertImages and the redactions it embeds.
''' </summary>
Public Class ImageTests

    Private ReadOnly frm As frmMain
    ''' <summary>
    ''' The folder sits under the log folder and ends in a separator; the constructor deletes it so
    ''' any file found afterwards was written by the test.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(LogFolder, "resources") & "/"

    ''' <summary>
    ''' ConvertImages is called directly rather than through Convert, so each test opens the log
    ''' itself after resetting both databases.
    ''' </summary>
    Public Sub New()
        ResetDatabases()
        frm = Form()
        OpenLog(frm)
        If Directory.Exists(root) Then Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' The blob's header: the page count, each page's length and the annotation length, big-endian.
    ''' </summary>
    Private Shared Function Header(ByVal ParamArray values As Integer()) As Byte()
        ' HostToNetworkOrder reverses each Int32 on a little-endian host, so GetBytes yields four
        ' big-endian bytes per value; Header(2, 100, 120, 50) is 16 bytes beginning 00 00 00 02.
        Return values.SelectMany(Function(v) BitConverter.GetBytes(IPAddress.HostToNetworkOrder(v))).ToArray()
    End Function

    Private Shared Function OnePageTiff(ByVal width As Integer) As Byte()
        Dim stream As New MemoryStream
        ' Disposing the Tiff writes out the page before ToArray, which still works once the
        ' MemoryStream is closed.
        Using page = Tiff.ClientOpen("page", "w", stream, New TiffStream())
            page.SetField(TiffTag.IMAGEWIDTH, width)
            page.SetField(TiffTag.IMAGELENGTH, 1)
            page.SetField(TiffTag.BITSPERSAMPLE, 8)
            page.SetField(TiffTag.SAMPLESPERPIXEL, 1)
            page.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISBLACK)
            page.SetField(TiffTag.ROWSPERSTRIP, 1)
            ' The single row is all zeros, so pages differ only by width.
            page.WriteScanline(New Byte(width - 1) {}, 0)
        End Using
        Return stream.ToArray()
    End Function

    Private Shared Function RedactionTag(ByVal file As String) As String
        Using page = Tiff.Open(file, "r")
            ' The second value GetField returns holds the tag's bytes, read as UTF-8 so the
            ' asserts can search them for rectangle attributes.
            Return Text.Encoding.UTF8.GetString(page.GetField(CType(700, TiffTag))(1).GetBytes())
        End Using
    End Function

    <Fact>
    Public Sub EachPageIsWrittenWithItsOwnRedaction()
        Dim page1 = OnePageTiff(8)
        ' Different widths give the two pages different lengths, so splitting them at the wrong
        ' offset would show up.
        Dim page2 = OnePageTiff(16)
        Dim annotations = Text.Encoding.ASCII.GetBytes("<annotations><annotation page=""1""><rectangle x=""10"" y=""20"" width=""30"" height=""40""/></annotation>" &
                                                       "<annotation page=""2""><rectangle x=""1"" y=""2"" width=""3"" height=""4""/></annotation></annotations>")
        ' The blob is laid out as the header, then each page's bytes in page order, then the
        ' annotation XML.
        Dim blob = Header(2, page1.Length, page2.Length, annotations.Length).Concat(page1).Concat(page2).Concat(annotations).ToArray()
        Using con = Connect(DestDb)
            frm.ConvertImages(blob, con, "2014000100", 7, 0, root, "Recording\2014\Mar\05")
        End Using
        ' One Images row is expected per page, each with its number and the document number plus a
        ' four-digit page suffix; Rows sorts them, so the order is fixed.
        Assert.Equal("7|Recording\2014\Mar\05|2014000100-0001.tif|1;7|Recording\2014\Mar\05|2014000100-0002.tif|2", Rows(DestDb, "DocID, RelativePath, FileName, PageNumber", "FROM Images"))
        Dim folder = Path.Combine(root, "Recording", "2014", "Mar", "05")
        Dim first = RedactionTag(Path.Combine(folder, "2014000100-0001.tif"))
        Dim second = RedactionTag(Path.Combine(folder, "2014000100-0002.tif"))
        ' Each file should hold only the rectangle from its own page's annotation.
        Assert.Contains("x=""10"" y=""20"" width=""30"" height=""40""", first)
        Assert.DoesNotContain("x=""1"" y=""2""", first)
        Assert.Contains("x=""1"" y=""2"" width=""3"" height=""4""", second)
        Assert.DoesNotContain("x=""10""", second)
    End Sub

    <Fact>
    Public Sub APageCountOver500WritesNothing()
        Using con = Connect(DestDb)
            ' The header claims 501 pages but no page bytes follow, and the whole document is
            ' expected to be rejected before any file or row is written.
            frm.ConvertImages(Header(501, 10, 10), con, "2014000100", 7, 0, root, "Recording")
        End Using
        Assert.Equal(String.Empty, Rows(DestDb, "DocID", "FROM Images"))
        Assert.Empty(Directory.GetFiles(root, "*", SearchOption.AllDirectories))
        ' The log line starts with the document number, so the rejected document can be
        ' identified.
        Assert.Contains("2014000100> image data appears to be invalid. No data or image could be recovered.", LogText())
    End Sub

End Class
