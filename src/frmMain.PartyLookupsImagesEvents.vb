' Copies legacy party name-and-address rows into a PartyLookup table. It also unpacks document
' blobs from a SQL Server source into per-page TIFF files, each with an Images row, and burns
' annotation rectangles into those pages. The form's event handlers load and save settings, pick
' folders, test the destination connection and start a conversion. ConvertAllImages walks
' ConversionKey rows in the destination, fetches each blob with SqlClient and passes it to the
' byte-array ConvertImages, which parses the blob's big-endian header. GetReceipt builds a Receipt
' from an ODBC RECEIPT row. The text boxes and the WriteLogEntry and UpdateStatus helpers supply
' inputs and report progress.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.IO
Imports System.Text
Imports System.Net
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Imaging
Imports System.Xml
Imports ConversionStorage

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    Public Sub ConvertParties(ByVal conSrc As OleDbConnection, ByVal conDest As OleDbConnection)

    End Sub

    Public Sub ConvertLegals(ByVal conSrc As OleDbConnection, ByVal conDest As OleDbConnection)


    End Sub

    ''' <summary>
    ''' Reads every NAMEADDRESS row and inserts one PartyLookup row for each, cutting each field to
    ''' a fixed width (name 70, addresses and city 50, state 2, zip 10, code 6) and logging each
    ''' cut. A failed insert is logged and the loop goes on, so one bad row does not stop the run.
    ''' Concatenating each column with String.Empty turns DBNull into an empty string, so null
    ''' columns are inserted as empty strings.
    ''' </summary>
    Public Sub ConvertPartyLookups(ByVal conSrc As OleDbConnection, ByVal conDest As OleDbConnection)
        Dim sql_SRC As String
        Dim sql_DEST As String
        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New OleDbCommand
        Dim oDA As New OleDbDataAdapter
        Dim reader As OleDbDataReader
        Dim oDT As New DataTable
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        Dim code As String
        Dim name As String
        Dim address As String
        Dim address2 As String
        Dim city As String
        Dim state As String
        Dim zip As String

        sql_SRC = "SELECT * FROM NAMEADDRESS"
        cmdSrc.CommandText = sql_SRC
        reader = cmdSrc.ExecuteReader

        While reader.Read()


            ' The name is cut first, so every later log message in this row shows the cut name.
            name = (reader("NAME") & String.Empty)
            If name.Length > 70 Then
                WriteLogEntry("Truncating name for party lookup: " & name)
                name = name.Substring(0, 70)
            End If
            address = (reader("ADDRESS1") & String.Empty)
            If address.Length > 50 Then
                WriteLogEntry("Truncating address1 for party lookup " & name & ": " & address)
                address = address.Substring(0, 50)
            End If
            address2 = (reader("ADDRESS2") & String.Empty)
            If address2.Length > 50 Then
                WriteLogEntry("Truncating address2 for party lookup " & name & ": " & address2)
                address2 = address2.Substring(0, 50)
            End If
            city = (reader("CITY") & String.Empty)
            If city.Length > 50 Then
                WriteLogEntry("Truncating city for party lookup " & name & ": " & city)
                city = city.Substring(0, 50)
            End If
            state = (reader("STATE") & String.Empty)
            ' Only values longer than two characters are upper-cased, so "Texas" becomes "TE",
            ' while a two-letter value such as "tx" is stored as read.
            If state.Length > 2 Then
                WriteLogEntry("Truncating state for party lookup " & name & ". The database was not using the two letter abbreviaion for this entry: " & state & ". Please verify the entry in the PartyLookup table.")
                state = state.Substring(0, 2)
                state = state.ToUpper()
            End If
            zip = reader("ZIP") & String.Empty
            If zip.Length > 10 Then
                WriteLogEntry("Truncating zip code for party lookup " & name & ": " & zip)
                zip = zip.Substring(0, 10)
            End If

            code = (reader("ABBREVIATION") & String.Empty)
            If code.Length > 6 Then
                WriteLogEntry("Truncating PartyCode for party lookup " & name & ": " & code)
                code = code.Substring(0, 6)
            End If

            UpdateStatus("Converting party lookups " & name, False)


            ' OleDb binds "?" placeholders by position, not by the parameter names, so the
            ' AddWithValue calls below must stay in the same order as the column list.
            sql_DEST = "INSERT INTO PartyLookup ([PartyName], [Address1], [Address2], [City], [State], [Zip], [PartyCode]) VALUES (?, ?, ?, ?, ?, ?, ?)"
            cmdDest.CommandText = sql_DEST
            ' The same command is reused for every row, so the previous row's parameters must be
            ' cleared before new ones are added.
            cmdDest.Parameters.Clear()
            cmdDest.Parameters.AddWithValue("@PartyName", name)
            cmdDest.Parameters.AddWithValue("@Address1", address)
            cmdDest.Parameters.AddWithValue("@Address2", address2)
            cmdDest.Parameters.AddWithValue("@City", city)
            cmdDest.Parameters.AddWithValue("@State", state)
            cmdDest.Parameters.AddWithValue("@Zip", zip)
            cmdDest.Parameters.AddWithValue("@PartyCode", code)

            Try
                cmdDest.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogEntry("Exception occurred writing party lookup " & name & ": " & ex.Message)
            End Try

        End While

        ' The reader is closed before the commands are disposed. The connections belong to the
        ' caller and stay open.
        reader.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    Public Sub ConvertImages(ByVal conSrc As OleDbConnection, ByVal conDest As OleDbConnection)

        Dim sql_SRC As String
        Dim sql_DEST As String
        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New OleDbCommand
        Dim oDA As New OleDbDataAdapter
        Dim reader As OleDbDataReader
        Dim oDT As New DataTable

    End Sub

    ''' <summary>
    ''' Converts all images in the conversion target
    ''' </summary>
    Public Sub ConvertAllImages(ByVal conSrc As OleDbConnection, ByVal conDest As OleDbConnection)

        Dim cmdSrc As New OleDbCommand
        Dim sqlSRC As New SqlClient.SqlConnection
        Dim cmdSQLSRC As New SqlClient.SqlCommand
        Dim cmdDest As New OleDbCommand
        Dim cmdCount As New OleDbCommand
        Dim cmdPermissions As New OleDbCommand
        Dim reader As OleDbDataReader
        Dim docId As Integer
        Dim attachId As String

        Dim docNum As String = String.Empty
        Dim Dept As String = String.Empty
        Dim fullPath As String = String.Empty
        Dim relPath As String = String.Empty
        Dim srcImages As String = String.Empty
        Dim recDate As String = String.Empty
        Dim pageNum As Integer = 0

        Dim data As Byte()
        Dim connString As String

        Dim startID As String = String.Empty
        Dim qty As String = String.Empty
        Dim topCount As Integer
        Dim topSql As String = String.Empty
        Dim whereSql As String = String.Empty
        Dim sqlStr As String

        ' The SqlClient connection string is built by putting the form's server and database text
        ' into the [server] and [database] placeholders of SQL_CLIENT. This second connection
        ' reads the blobs while conSrc serves the OleDb commands.
        connString = Replace(Replace(SQL_CLIENT, "[server]", txtSrcServer.Text), "[database]", txtSrcDatabase.Text)
        cmdSrc.Connection = conSrc
        sqlSRC.ConnectionString = connString
        sqlSRC.Open()
        cmdSQLSRC.Connection = sqlSRC

        cmdPermissions.Connection = conSrc
        cmdDest.Connection = conDest
        cmdCount.Connection = conDest

        sqlStr = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"

        cmdDest.CommandText = sqlStr
        ' Image files go under the resource_path option plus "\Images\". If the option row is
        ' missing, ExecuteScalar gives Nothing and the root is just "\Images\".
        srcImages = cmdDest.ExecuteScalar & "\Images\"

        startID = txtStartID.Text & String.Empty

        If Not String.IsNullOrEmpty(startID) Then
            whereSql = "WHERE DocumentID >= ? "
            ' This parameter stays on cmdDest and binds to the "?" in the ConversionKey query
            ' built below. The scalar query above ran before it was added.
            cmdDest.Parameters.AddWithValue("@StartID", startID)
        Else
            whereSql = String.Empty
        End If

        qty = txtQty.Text & String.Empty

        ' "ALL", "all", "*", an empty box or any non-numeric text all mean no row limit. For
        ' example, "25" with start ID 100 builds "SELECT Top 25 * FROM ConversionKey WHERE
        ' DocumentID >= ? ORDER BY DocumentID, AttachmentID".
        If qty = "ALL" Or qty = "all" Or qty = "*" Then
            qty = String.Empty
        End If

        If Not String.IsNullOrEmpty(qty) AndAlso Integer.TryParse(qty, topCount) Then
            topSql = " Top " & topCount
        End If

        sqlStr = "SELECT" & topSql & " * FROM ConversionKey " & whereSql & "ORDER BY DocumentID, AttachmentID"
        cmdDest.CommandText = sqlStr

        reader = cmdDest.ExecuteReader

        While reader.Read()

            ' DocumentID only labels log lines. DocID is the destination document key, and
            ' AttachmentID selects the blob in the source.
            Dim docNo As String = (reader("DocumentID") & String.Empty)
            Dim count As Integer

            ' Val returns 0 for an empty or non-numeric DocID, and a zero docId sends the row to
            ' the skip branch below.
            docId = Val(reader("DocID") & String.Empty)
            attachId = (reader("AttachmentID") & String.Empty)

            ' The existing image count for the document becomes the page-number offset in
            ' ConvertImages, so new pages are numbered after pages already stored.
            sqlStr = "SELECT COUNT(ImageID) FROM Images WHERE DocID = " & docId

            cmdCount.CommandText = sqlStr

            count = Val(cmdCount.ExecuteScalar & String.Empty)

            'determine destination path based on doc date

            Dept = GetDeptName(conDest, docId)

            If docId > 0 Then
                recDate = GetRecDate(conDest, docId)
                ' The folder path has the form Dept\yyyy\MMM\dd. In a .NET format string "\\"
                ' yields a literal backslash, giving year, abbreviated month and two-digit day
                ' folders. The month abbreviation follows the current culture.
                relPath = Dept & "\" & Format(DateValue(recDate), "yyyy\\MMM\\dd")
                fullPath = srcImages & relPath
                docNum = GetDocNumber(conDest, docId)


            End If

            ' ExecuteScalar returns the first column of the first row from either table. If the
            ' attachment has no data in either table, data is Nothing and the document is skipped
            ' without a log entry.
            cmdSQLSRC.CommandText = "SELECT DOCUMENTDATA FROM DOCUMENTDATA WHERE DOCUMENTID = @AttachmentID UNION SELECT DOCUMENTDATA FROM DOCUMENTDATA2 WHERE DOCUMENTID = @AttachmentID"
            cmdSQLSRC.Parameters.Clear()
            cmdSQLSRC.Parameters.AddWithValue("@AttachmentID", attachId)

            data = TryCast(cmdSQLSRC.ExecuteScalar, Byte())
            ' A DOCUMENTDATA row without data can come first; the data is then read from
            ' DOCUMENTDATA2.
            If data Is Nothing Then
                cmdSQLSRC.CommandText = "SELECT DOCUMENTDATA FROM DOCUMENTDATA2 WHERE DOCUMENTID = @AttachmentID"
                data = TryCast(cmdSQLSRC.ExecuteScalar, Byte())
            End If
            UpdateStatus("Converting images for doc " & docNum, False)

            ' Pages are written only when the document exists and a blob was found. A missing
            ' document is logged, but a missing blob is not.
            If docId > 0 Then

                If data IsNot Nothing Then

                    ' srcImages and relPath are passed as separate arguments so that the Images
                    ' row stores only the relative path.
                    ConvertImages(data, conDest, docNum, docId, count, srcImages, relPath)

                End If
            Else
                WriteLogEntry(docNo & "> no document found. Skipping image conversion.")
            End If


        End While

        ' Only the OleDb reader and the SqlClient connection opened here are closed. conSrc and
        ' conDest stay open for the caller.
        reader.Close()
        cmdPermissions.Dispose()
        cmdSrc.Dispose()
        cmdSQLSRC.Dispose()
        cmdDest.Dispose()
        sqlSRC.Close()

    End Sub

    ''' <summary>
    ''' The blob holds, as big-endian Int32 values, a page count N, then N page byte lengths, then
    ''' an annotation length. These are followed by the N TIFF pages back to back and then the
    ''' annotation XML. Each page is saved as docNo-NNNN.tif, where NNNN is the page index plus
    ''' imgCount, padded to four digits. With imgCount 2, the first page becomes "-0003.tif" and
    ''' PageNumber 3.
    ''' </summary>
    Public Sub ConvertImages(ByVal data As Byte(), ByVal con As OleDbConnection, ByVal docNo As String, ByVal docId As Integer, ByVal imgCount As Integer, ByVal dest As String, ByVal rel As String)

        Dim XmlBytes As Byte()
        Dim xmlString As String
        Dim br As BinaryReader
        Dim cmd As New OleDbCommand
        Dim tiff As New TiffEncoder(CType(2, TiffCompression))
        Dim fileName As String = String.Empty
        Dim pageNum As String = String.Empty
        Dim imageNum As Integer = 0
        Dim pageCount As Integer = 0
        Dim pageNumMap As New Dictionary(Of Integer, String)
        Dim imageStream As MemoryStream
        Dim savePath As String = String.Empty
        Dim filePath As String = String.Empty
        Dim binData As Byte()
        Dim annLength As Integer
        Dim extension As String = ".tif"
        Dim documentCount As Integer
        Dim imageLengths As List(Of Integer)
        Dim sql As String
        Dim annLengthNetworkOrder As Integer
        Dim pageLength As Integer
        Dim headerOffset As Integer
        Dim ex As Exception

        cmd.Connection = con

        imageStream = New MemoryStream(data)

        filePath = dest & rel

        ' CreateDirectory builds every missing level of the dated path in one call.
        If Not Directory.Exists(filePath) Then
            Directory.CreateDirectory(filePath)
        End If

        ' The UTF7 encoding only affects character reads. ReadInt32 and ReadBytes, the only reads
        ' used here, take raw bytes.
        br = New BinaryReader(imageStream, Encoding.UTF7)

        'read the tiff document count
        documentCount = GetBigEndianInt(br.ReadInt32)

        imageLengths = New List(Of Integer)

        ' A count above 500 is treated as a corrupt header, and the method returns before any file
        ' or row is written. A zero or negative count skips the page loop.
        If documentCount > 500 Then
            WriteLogEntry(docNo & "> image data appears to be invalid. No data or image could be recovered.")
            Return
        End If

        For i As Integer = 1 To documentCount
            imageLengths.Add(GetBigEndianInt(br.ReadInt32))
        Next

        'read the annotation length
        annLengthNetworkOrder = br.ReadInt32
        'Set initial offset to the end of the header segment  
        headerOffset = (documentCount + 2) * 4

        annLength = GetBigEndianInt(annLengthNetworkOrder)

        ReDim binData(0)

        For i As Integer = 0 To imageLengths.Count - 1
            'Read in raw tiff data and write to disk

            pageLength = imageLengths.Item(i)
            ReDim Preserve binData(pageLength - 1)
            ' Near the end of the stream ReadBytes can return fewer than pageLength bytes, and the
            ' file is then written with that shorter length.
            binData = br.ReadBytes(pageLength)

            savePath = String.Concat(dest, rel)

            imageNum = i + 1 + imgCount

            pageNum = imageNum.ToString.PadLeft(4, "0"c)
            fileName = String.Concat(docNo, "-", pageNum, extension)

            savePath = String.Concat(savePath, "\", fileName)

            ' FileMode.Create overwrites a file of the same name, so rerunning a document replaces
            ' its page files.
            Using writeStream As New FileStream(savePath, FileMode.Create)
                writeStream.Write(binData, 0, binData.Length)
            End Using

            ' The map key is the offset page number, so an annotation's page attribute must use
            ' the same numbering to match a written file.
            pageNumMap.Add(imageNum, savePath)

            sql = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (?, ?, ?, ?)"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@DocID", docId)
            cmd.Parameters.AddWithValue("@RelativePath", rel & String.Empty)
            cmd.Parameters.AddWithValue("@FileName", fileName)
            cmd.Parameters.AddWithValue("@PageNumber", imageNum)

            ' A failed Images insert is logged, and the page file stays on disk.
            Try
                cmd.ExecuteNonQuery()
            Catch ex
                WriteLogEntry(docNo & "> could not write image record " & fileName & ": " & ex.Message)
            End Try

        Next

        ' The annotation XML is read only after every page, because it follows the page data in
        ' the blob.
        XmlBytes = br.ReadBytes(annLength)
        xmlString = Encoding.UTF7.GetString(XmlBytes)

        If Not String.IsNullOrEmpty(xmlString) Then


            Dim xml As XElement = XElement.Load(XmlUtility.GetXmlReader(xmlString))

            ' Every element in the tree, including the root, yields a row. Elements without a page
            ' attribute give a Nothing key, and the check below drops them. Each coordinate comes
            ' from the element's first rectangle child.
            Dim annLists = From element In xml.DescendantsAndSelf()
                           Select p = element.@page, x = element.<rectangle>.@x, y = element.<rectangle>.@y, h = element.<rectangle>.@height, w = element.<rectangle>.@width

            Dim groupings = From element In annLists Group By key = element.p Into Group Select key, Anns = Group

            For Each element In groupings
                Dim pageNumb As Integer
                Dim chunk = element
                If Not chunk.key Is Nothing And Not chunk.Anns Is Nothing Then
                    ' A page attribute that is not a number makes CInt throw, and that exception
                    ' is not caught in this method.
                    pageNumb = CInt(chunk.key)

                    Dim rectangleArr As New List(Of Rectangle)

                    ' Each group whose page was written above is embedded into that page's file,
                    ' and any other group is logged.
                    If pageNumMap.ContainsKey(pageNumb) Then

                        Dim pagePath As String = pageNumMap.Item(pageNumb)

                        For Each innerElement In chunk.Anns
                            ' Rectangle takes x, y, width, height in that order, while the XML
                            ' supplies height before width. A missing attribute converts to 0.
                            Dim recObj As New Rectangle(CInt(innerElement.x), CInt(innerElement.y), CInt(innerElement.w), CInt(innerElement.h))
                            rectangleArr.Add(recObj)
                        Next

                        Dim redactions As New ImageRedactions
                        redactions.EmbedRedactions(pagePath, rectangleArr)
                    Else
                        ' fileName still holds the last page written, not the page the annotation
                        ' names.
                        WriteLogEntry(fileName & " did not write annotation due to non-matching page number")
                    End If
                End If
            Next

        End If


        cmd.Dispose()

    End Sub

    Private Sub gbDest_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub linkSaveSettings_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles linkSaveSettings.LinkClicked
        SaveSettings()
    End Sub

    ''' <summary>
    ''' The version label shows the ClickOnce deployment version when the app is network-deployed,
    ''' and otherwise the assembly's product version.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadSettings()

        If Deployment.Application.ApplicationDeployment.IsNetworkDeployed Then
            Me.lblVersion.Text = "Version " & Deployment.Application.ApplicationDeployment.CurrentDeployment.CurrentVersion.ToString
        Else
            Me.lblVersion.Text = "Version " & Application.ProductVersion
        End If
    End Sub

    ''' <summary>
    ''' The source image and log buttons share one folder dialog, so each shows the path last chosen
    ''' in either.
    ''' </summary>
    Private Sub btnSrcBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSrcBrowse.Click
        If dlgFolder.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            txtSrcImages.Text = dlgFolder.SelectedPath

        End If
    End Sub

    Private Sub btnLogBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogBrowse.Click
        If dlgFolder.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            txtLog.Text = dlgFolder.SelectedPath
        End If
    End Sub

    Private Sub btnConvert_ChangeUICues(ByVal sender As Object, ByVal e As System.Windows.Forms.UICuesEventArgs)

    End Sub

    Private Sub btnConvert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConvert.Click
        Convert()
    End Sub

    ''' <summary>
    ''' When RECEIPT has a row for receiptNum, the receipt takes RDATE and, where the detail XML
    ''' supplies them, the payer and legacy number. Otherwise it gets the "Converted" customer and
    ''' the recordDate argument. Amount is allFees in both branches. An exception in the found
    ''' branch is logged, and the function returns Nothing.
    ''' </summary>
    Public Function GetReceipt(ByVal Src As OdbcConnection, ByVal Dest As OleDbConnection, ByVal receiptNum As String, ByVal RecNumber As String, ByVal cust As String, ByVal recordDate As String, ByVal allFees As Decimal) As ConversionStorage.Domain.Receipt

        Dim cmdDest As New OleDb.OleDbCommand
        Dim cmdSrc As New Odbc.OdbcCommand
        Dim reader As Odbc.OdbcDataReader
        Dim sql As String
        Dim legacyReceiptNumber As String = String.Empty


        Dim rec As ConversionStorage.Domain.Receipt

        Dim rDate As String = recordDate
        Dim amount As Decimal = 0
        Dim customerID As Integer


        cmdSrc.Connection = Src
        cmdDest.Connection = Dest

        sql = "SELECT * FROM RECEIPT WHERE RNUMBER = ?"
        cmdSrc.CommandText = sql
        ' The ODBC "?" placeholder is bound by position. The name given here is not used for
        ' matching.
        cmdSrc.Parameters.AddWithValue("@RNUMBER", receiptNum & String.Empty)

        reader = cmdSrc.ExecuteReader()

        If reader.Read() Then

            Dim user As String = (reader("USERID") & String.Empty)
            Dim userID As Integer = GetUserID(Dest, user)
            rDate = reader("RDATE").ToString()

            Dim detailXML As String = reader("DETAILXML") & String.Empty

            Try
                ' An empty or unreadable detail XML is passed over, and the receipt is built from the
                ' values passed in.
                If Not String.IsNullOrEmpty(detailXML) Then
                    Try
                        Dim xml As XElement = XElement.Load(XmlUtility.GetXmlReader(detailXML))

                        Dim receiptVariables = From element In xml.DescendantsAndSelf()
                                               Select receiptId = element.@number, paidBy = element.@name, totalAmt = element.@total

                        ' cust is overwritten by every element visited, including ones without a
                        ' name attribute. Its final value comes from the first element with a
                        ' non-empty number, or from the last element if none has one.
                        For Each element In receiptVariables
                            legacyReceiptNumber = element.receiptId & String.Empty
                            cust = element.paidBy & String.Empty
                            amount = CDec(element.totalAmt)
                            If Not String.IsNullOrEmpty(legacyReceiptNumber) Then
                                Exit For
                            End If
                        Next
                    Catch ex As Exception
                        WriteLogEntry(RecNumber & "> " & ex.Message)
                    End Try
                End If

                ' An empty customer name gives customer ID 0 rather than a lookup.
                If Not String.IsNullOrEmpty(cust) Then
                    If cust.Length > 50 Then
                        WriteLogEntry(RecNumber & "> truncating customer " & cust)
                        cust = cust.Substring(0, 50)
                    End If
                    customerID = GetCustomerID(Dest, cust)
                Else
                    customerID = 0
                End If

                rec = New Domain.Receipt

                rec.ReceiptNumber = RecNumber '20090820
                ' An RDATE value that CDate cannot parse throws into the outer Catch, and that
                ' receipt comes back as Nothing.
                rec.ReceiptDateTime = CDate(rDate)
                rec.Memo = "Original ReceiptNumber: " & legacyReceiptNumber
                rec.CustomeriD = customerID
                rec.CustomerName = cust
                rec.Amount = allFees

                GetReceipt = rec

            Catch ex As Exception
                WriteLogEntry(RecNumber & "> " & ex.Message)
            End Try

        Else

            customerID = GetCustomerID(Dest, "Converted")

            rec = New Domain.Receipt

            rec.ReceiptNumber = RecNumber
            ' Here CDate runs outside any Try, so an unparseable recordDate throws out to the
            ' caller.
            rec.ReceiptDateTime = CDate(rDate)
            rec.Memo = String.Empty
            rec.CustomeriD = customerID
            rec.CustomerName = "Converted"
            rec.Amount = allFees
            GetReceipt = rec

        End If

        reader.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Function

    Private Function GetXMPData(ByVal annotationXML As String, ByVal page As Integer) As Byte()
        Dim xmpData As Byte()

        Return xmpData
    End Function

    ''' <summary>
    ''' Converts a 32-bit integer from network order to host order.
    ''' </summary>
    ''' <param name="source">Integer in network order.</param>
    Private Function GetBigEndianInt(ByVal source As Int32) As Int32

        ' A count stored as bytes 00 00 00 03 reads on a little-endian host as 50331648.
        ' NetworkToHostOrder turns that into 3, and on a big-endian host it leaves the value
        ' unchanged.
        Return IPAddress.NetworkToHostOrder(source)

    End Function

    ''' <summary>
    ''' Gets the offset in the byte array of the first tiff document
    ''' </summary>
    ''' <param name="buffer">Buffer containing a tiff document.</param>
    Private Function GetTIFFIndex(ByRef buffer As String) As Integer

        ' These are the TIFF signatures for little-endian ("II*" and a null) and big-endian ("MM",
        ' a null and "*") files. The little-endian match is preferred even when a big-endian
        ' signature comes earlier, and -1 means neither was found.
        Dim byteOrder As String = "II*" & ChrW(0)
        Dim alternateByteOrder As String = "MM" & ChrW(0) & "*"
        Dim itemIndex As Integer

        itemIndex = buffer.IndexOf(byteOrder)

        If itemIndex = -1 Then           'search for alternate byte ordering, absence of the desired byte order indicates an index of -1, which we do not want
            itemIndex = buffer.IndexOf(alternateByteOrder)
        End If

        Return itemIndex

    End Function

    ''' <summary>
    ''' Only the byte order found first is searched for again. When neither signature is present,
    ''' the list comes back empty. Each entry after the first is a position within the buffer as
    ''' trimmed after the previous match. Because buffer is ByRef, the caller's string is left
    ''' trimmed as well.
    ''' </summary>
    Private Function GetTIFFIndexes(ByRef buffer As String) As List(Of Integer)

        Dim byteOrder As String = "II*" & ChrW(0)
        Dim alternateByteOrder As String = "MM" & ChrW(0) & "*"
        Dim itemIndex As Integer
        Dim order As String
        Dim indexes As New List(Of Integer)
        Dim tempBuffer As String = String.Empty
        Dim tempOffset As String = String.Empty

        itemIndex = buffer.IndexOf(byteOrder)

        If itemIndex = -1 Then           'search for alternate byte ordering, absence of the desired byte order indicates an index of -1, which we do not want
            itemIndex = buffer.IndexOf(alternateByteOrder)
            order = alternateByteOrder
        Else
            order = byteOrder

        End If

        While buffer.Contains(order)
            itemIndex = buffer.IndexOf(order)
            indexes.Add(itemIndex)
            buffer = buffer.Substring(itemIndex + 1, buffer.Length - (itemIndex + 1))
        End While

        Return indexes

    End Function

    ''' <summary>
    ''' Gives the text from the first annotations opening tag through the end of the last closing
    ''' tag, so nested or repeated blocks come back as one span.
    ''' </summary>
    Private Function GetAnnotationString(ByVal buffer As String) As String

        Dim tag As String = "<annotations>"
        Dim closeTag As String = "</annotations>"
        Dim startIndex As Integer = 0
        Dim endIndex As Integer = 0
        Dim annotationString As String = String.Empty

        startIndex = buffer.IndexOf(tag)
        endIndex = buffer.LastIndexOf(closeTag)

        ' The span runs from the first opening tag to the end of the last closing tag, and is
        ' empty when either tag is missing.
        If startIndex >= 0 And endIndex > startIndex Then

            annotationString = buffer.Substring(startIndex, (endIndex + closeTag.Length) - startIndex)
        End If

        Return annotationString

    End Function

    Private Sub txtQty_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtQty.TextChanged

    End Sub

    ''' <summary>
    ''' The button is disabled while the open attempt blocks, and it is enabled again once the
    ''' result box closes. The exception's message is discarded, so every failure shows the same
    ''' dialog.
    ''' </summary>
    Private Sub btnTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTest.Click
        Dim connection As New OleDbConnection
        Dim failure As Boolean

        btnTest.Enabled = False

        connection.ConnectionString = GetConstr()

        Try
            connection.Open()
            connection.Close()
        Catch ex As Exception
            failure = True

        End Try

        If failure Then
            MessageBox.Show("Could not connect to database", "Database or server not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("Successfully connected to database", "Connection successful", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If


        btnTest.Enabled = True

    End Sub
End Class
