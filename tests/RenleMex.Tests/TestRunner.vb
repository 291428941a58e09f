Imports System.Data.OleDb
Imports System.Reflection

''' <summary>
''' Runs every Fact of this assembly, one after another on this one thread, since the program's
''' classes reach frmMain through its default instance, which belongs to the thread that made it.
''' </summary>
Public Class TestRunner

    <STAThread>
    Public Shared Function Main(ByVal args As String()) As Integer
        Dim passed, failed As Integer
        For Each testClass As Type In GetType(TestRunner).Assembly.GetTypes().OrderBy(Function(c) c.Name)
            For Each test As MethodInfo In testClass.GetMethods().Where(Function(m) m.GetCustomAttributes(GetType(FactAttribute), False).Any())
                If args.Length > 0 AndAlso Not args.Contains(test.Name) Then Continue For
                Try
                    test.Invoke(Activator.CreateInstance(testClass), Nothing)
                    passed += 1
                    Console.WriteLine("PASS " & testClass.Name & "." & test.Name)
                Catch ex As TargetInvocationException
                    failed += 1
                    Console.WriteLine("FAIL " & testClass.Name & "." & test.Name & Environment.NewLine & ex.InnerException.ToString())
                End Try
            Next
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function

End Class

''' <summary>
''' What the tests share: the window as the program joins it, the two stand-in databases, the
''' dialogs the window opens and the log it writes.
''' </summary>
Public Module Harness

    Public Const SourceDb As String = "RecoSource"
    Public Const DestDb As String = "RecoDest"

    Public ReadOnly LogFolder As String = Path.Combine(Path.GetTempPath(), "RenleMexTestLog")

    ''' <summary>
    ''' The default instance, shown, pointed at the stand-in databases, with every step unchecked.
    ''' </summary>
    Public Function Form() As frmMain
        Dim frm As frmMain = Global.RenleMex.My.MyProject.Forms.frmMain
        If Not frm.Visible Then frm.Show()
        frm.txtSrcServer.Text = "localhost"
        frm.txtSrcDatabase.Text = SourceDb
        frm.txtDestServer.Text = "localhost"
        frm.txtDestDatabase.Text = DestDb
        Directory.CreateDirectory(LogFolder)
        frm.txtLog.Text = LogFolder
        frm.txtStartID.Text = String.Empty
        frm.txtQty.Text = "ALL"
        For Each box In frm.gbAreas.Controls.OfType(Of CheckBox)()
            box.Checked = False
        Next
        Return frm
    End Function

    ''' <summary>
    ''' Runs the action and answers with OK every dialog it opens; gives each dialog's caption and
    ''' message.
    ''' </summary>
    Public Function AnswerDialogs(ByVal action As Action) As List(Of String)
        Dim seen As New List(Of String)
        Dim ticker As New Timer With {.Interval = 200}
        AddHandler ticker.Tick,
            Sub()
                For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso TypeOf f IsNot frmMain).ToList()
                    Dim message = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    seen.Add(dialog.Text & ": " & If(message Is Nothing, String.Empty, message.GetValue(dialog)))
                    Dim ok = AllControls(dialog).OfType(Of Button)().First(Function(b) b.Text.Replace("&", String.Empty) = "OK")
                    ok.PerformClick()
                Next
            End Sub
        ticker.Start()
        Try
            action()
        Finally
            ticker.Stop()
            ticker.Dispose()
        End Try
        Return seen
    End Function

    Private Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>
    ''' Empties every table the conversion fills, in both databases.
    ''' </summary>
    Public Sub ResetDatabases()
        For Each table In {"ADDRESSBOOK", "HOUSEACCOUNT", "NAMEADDRESS", "XUSER", "SETTINGXML", "DOCUMENT", "DOCUMENTDATA", "DOCUMENTDATA2", "RECEIPT"}
            Exec(SourceDb, "TRUNCATE TABLE " & table)
        Next
        For Each table In {"Customers", "PartyLookup", "Users", "Subdivisions", "Instruments", "Documents", "DocInstruments", "Receipts", "ReceiptItems",
                           "Transactions", "EventLog", "Parties", "Legals", "AssessorNumbers", "RelatedDocuments", "Images", "MarriageLicenses", "MarriageParties"}
            Exec(DestDb, "TRUNCATE TABLE " & table)
        Next
        Exec(DestDb, "DROP TABLE IF EXISTS ConversionKey")
        If File.Exists(Path.Combine(LogFolder, "log.txt")) Then File.Delete(Path.Combine(LogFolder, "log.txt"))
    End Sub

    Public Function Connect(ByVal database As String) As OleDbConnection
        Dim con As New OleDbConnection
        con.ConnectionString = "Provider=SQLOLEDB.1;Integrated Security=SSPI;Initial Catalog=" & database & ";Data Source=localhost;"
        con.Open()
        Return con
    End Function

    Public Function Scalar(ByVal database As String, ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Using con = Connect(database), cmd As New OleDbCommand
            cmd.Connection = con
            cmd.CommandText = sql
            For Each value In values
                cmd.Parameters.AddWithValue("?", value)
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Exec(ByVal database As String, ByVal sql As String, ByVal ParamArray values As Object())
        Using con = Connect(database), cmd As New OleDbCommand
            cmd.Connection = con
            cmd.CommandText = sql
            For Each value In values
                cmd.Parameters.AddWithValue("?", value)
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Every row of the query, its columns joined by "|" and the rows, in order, by ";".
    ''' </summary>
    Public Function Rows(ByVal database As String, ByVal columns As String, ByVal fromWhere As String) As String
        Dim row = "CONCAT_WS('|', " & columns & ")"
        Return Scalar(database, "SELECT GROUP_CONCAT(" & row & " ORDER BY " & row & " SEPARATOR ';') " & fromWhere) & String.Empty
    End Function

    Public Function LogText() As String
        Using reader As New StreamReader(New FileStream(Path.Combine(LogFolder, "log.txt"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd()
        End Using
    End Function

End Module

''' <summary>
''' Source rows as the old system holds them.
''' </summary>
Public Module SourceData

    ''' <summary>
    ''' A document's XML: each field is its name followed by its values.
    ''' </summary>
    Public Function DocXml(ByVal ParamArray fields As String()()) As Byte()
        Dim user As New XElement("user")
        For Each field In fields
            user.Add(New XElement("f", New XAttribute("n", field(0)), New XAttribute("c", "s"), field.Skip(1).Select(Function(v) New XElement("v", v))))
        Next
        Return Text.Encoding.UTF8.GetBytes(New XElement("idoc", New XElement("system"), user).ToString())
    End Function

    Public Sub AddDocument(ByVal documentId As String, ByVal format As String, ByVal xml As Byte())
        Exec(SourceDb, "INSERT INTO DOCUMENT (DOCUMENTID, DOCUMENTFORMAT, DOCUMENTTITLE, CREATEDBY, CREATEDATE, MODIFIEDBY, MODIFICATIONDATE) VALUES (?, ?, 'Deed', 'jsmith', '2014-03-05 09:30:00', 'jsmith', '2014-03-06 11:00:00')", documentId, format)
        Exec(SourceDb, "INSERT INTO DOCUMENTDATA (DOCUMENTID, DOCUMENTDATA) VALUES (?, ?)", documentId, xml)
    End Sub

    ''' <summary>
    ''' Leaves the document's DOCUMENTDATA row without data and puts its XML in DOCUMENTDATA2.
    ''' </summary>
    Public Sub MoveToDocumentData2(ByVal documentId As String)
        Exec(SourceDb, "INSERT INTO DOCUMENTDATA2 SELECT * FROM DOCUMENTDATA WHERE DOCUMENTID = ?", documentId)
        Exec(SourceDb, "UPDATE DOCUMENTDATA SET DOCUMENTDATA = NULL WHERE DOCUMENTID = ?", documentId)
    End Sub

    ''' <summary>
    ''' A destination document, as an earlier run of the documents step leaves it.
    ''' </summary>
    Public Function AddConvertedDocument(ByVal docNumber As String, Optional ByVal fileNumber As String = "") As Integer
        Exec(DestDb, "INSERT INTO Documents (DocNumber, DepartmentID, FileNumber, RecordDateTime) VALUES (?, 1, ?, '2014-03-05 10:15:00')", docNumber, fileNumber)
        Return CInt(Scalar(DestDb, "SELECT DocID FROM Documents WHERE DocNumber = ?", docNumber))
    End Function

    ''' <summary>
    ''' Checks the given steps and clicks Convert; gives the dialogs it showed.
    ''' </summary>
    Public Function RunConvert(ByVal frm As frmMain, ByVal ParamArray steps As CheckBox()) As List(Of String)
        For Each stepBox In steps
            stepBox.Checked = True
        Next
        Return AnswerDialogs(Sub() frm.btnConvert.PerformClick())
    End Function

    ''' <summary>
    ''' Opens the form's log, as Convert does, for a step called on its own.
    ''' </summary>
    Public Sub OpenLog(ByVal frm As frmMain)
        Dim logFile As New FileStream(Path.Combine(LogFolder, "log.txt"), FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
        GetType(frmMain).GetField("mLogFile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(frm, logFile)
        GetType(frmMain).GetField("mLogWriter", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(frm, New StreamWriter(logFile) With {.AutoFlush = True})
    End Sub

End Module
