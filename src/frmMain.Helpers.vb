' Holds the main form's helper routines: a log writer, a throttled status label, copying
' connection settings between the text boxes and My.Settings, and many one-value database lookups.
' Each lookup takes an open OleDbConnection from the caller, builds a SQL string with text values
' passed through SqlSafe, and reads one value with ExecuteScalar. Numeric lookups pass the result
' through Val after appending an empty string, so a missing row comes back as 0. GetSubdivisionID
' and HasKeyTable instead open and close their own connection, filling SQL_CONSTR from the
' destination server and database boxes. GetConstr fills the same template from the source boxes.
Imports System.Data.OleDb
Imports ConversionStorage
Imports System.Security.Cryptography

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Logging "

    Public Sub WriteLogEntry(ByVal msg As String)
        ' A line is silently dropped when mLogFile cannot be written, and nothing is flushed here.
        If mLogFile.CanWrite Then mLogWriter.WriteLine(msg)
    End Sub

#End Region

    ' The time of the last status repaint.
    Private mLastStatusUpdate As Date

    Public Sub UpdateStatus(ByVal Message As String, Optional Force As Boolean = False)
        ' Repaints at most once per second unless Force is set; the first call always passes
        ' because the field starts at Date.MinValue. For example, after a repaint at 10:00:00, a
        ' call at 10:00:00.6 is skipped and its message never shown, while one at 10:00:01 is
        ' displayed.
        If mLastStatusUpdate.AddSeconds(1) <= Now Or Force Then
            lblStatus.Text = Message
            ' DoEvents lets the label paint and the form handle input while long work runs on the
            ' UI thread, so event handlers may run in the middle of the caller's loop.
            Application.DoEvents()
            mLastStatusUpdate = Now
        End If
    End Sub

    Public Sub SaveSettings()

        ' Values are stored in My.Settings in memory; this method does not call My.Settings.Save
        ' itself.
        My.Settings.SrcServer = txtSrcServer.Text
        My.Settings.SrcDatabase = txtSrcDatabase.Text
        My.Settings.ImageFolder = txtSrcImages.Text

        My.Settings.DestServer = txtDestServer.Text
        My.Settings.DestDatabase = txtDestDatabase.Text
        My.Settings.LogFolder = txtLog.Text

        ' The confirmation is shown after every call, since nothing above can report a failure.
        MessageBox.Show("Server settings were successfully saved", "Settings Saved", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    Public Sub LoadSettings()
        ' assign locations to text boxes

        txtSrcServer.Text = My.Settings.SrcServer
        ' Mirrors SaveSettings key for key, so adding a setting means changing both methods.
        txtSrcDatabase.Text = My.Settings.SrcDatabase
        txtSrcImages.Text = My.Settings.ImageFolder

        txtDestServer.Text = My.Settings.DestServer
        txtDestDatabase.Text = My.Settings.DestDatabase
        txtLog.Text = My.Settings.LogFolder

    End Sub

    Public Sub SetFormState(ByVal enable As Boolean)
        ' All input groups and the save link switch together, so one call locks or unlocks the
        ' whole form.
        gbSource.Enabled = enable
        gbDest.Enabled = enable
        gbAreas.Enabled = enable
        gbRun.Enabled = enable
        linkSaveSettings.Enabled = enable
    End Sub

#Region " Recorder Document Actions "

    Public Function GetDocID(con As OleDbConnection, DocNum As String) As Integer

        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        ' SqlSafe doubles quotes so the value stays inside the literal; when several rows share a
        ' DocNumber, the query sets no order, so which DocID comes back is not fixed.
        sql = "SELECT DocID FROM Documents WHERE DocNumber = '" & SqlSafe(DocNum) & "'"
        cmd.CommandText = sql
        ' ExecuteScalar gives Nothing when no row matches; appending "" turns that into "", and
        ' Val("") is 0. A row with DocID 57 gives Val("57"), which narrows to 57.
        GetDocID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()

    End Function

    Public Function GetRecordedDocID(ByVal con As OleDbConnection, ByVal fileNum As String) As Integer

        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        ' Same pattern as GetDocID, but keyed on FileNumber.
        sql = "SELECT DocID FROM Documents WHERE FileNumber = '" & SqlSafe(fileNum) & "'"
        cmd.CommandText = sql
        GetRecordedDocID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()

    End Function

#End Region

#Region " Marriage Licenses "

    Public Function GetLicenseID(ByVal con As OleDbConnection, ByVal lic As String) As Integer

        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        sql = "SELECT LicenseID FROM MarriageLicenses WHERE LicenseNumber = '" & SqlSafe(lic) & "'"
        cmd.CommandText = sql
        GetLicenseID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()

    End Function

    Public Function GetMarriagePartyID(ByVal con As OleDbConnection, ByVal type As Integer, ByVal lic As Integer) As Integer

        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        ' SqlSafe only turns the integer into text here, and type is appended as is: lic 42 and
        ' type 1 give "... WHERE LicenseID = 42 AND Type = 1".
        sql = "SELECT PartyID FROM MarriageParties WHERE LicenseID = " & SqlSafe(lic) & " AND Type = " & type
        cmd.CommandText = sql
        GetMarriagePartyID = Val(cmd.ExecuteScalar & String.Empty)
        cmd.Dispose()

    End Function

#End Region

#Region " Receipts "

    Public Function GetReceiptCount(con As OleDbConnection) As Integer
        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        ' COUNT always returns one row, so 0 here means an empty table rather than a missing row.
        sql = "SELECT COUNT(ReceiptID) FROM Receipts"
        cmd.CommandText = sql
        GetReceiptCount = Val(cmd.ExecuteScalar & String.Empty)
        cmd.Dispose()
    End Function

    Public Function GetReceiptID(ByVal con As OleDbConnection, ByVal RecNum As String) As Integer

        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        sql = "SELECT ReceiptID FROM Receipts WHERE ReceiptNumber = '" & SqlSafe(RecNum) & "'"
        cmd.CommandText = sql
        GetReceiptID = Val(cmd.ExecuteScalar & String.Empty)
        cmd.Dispose()

    End Function

    Public Function GetReceiptItemId(ByVal con As OleDbConnection, ByVal recID As Integer) As Integer

        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        ' A receipt with several items matches several rows, and only the first row returned is
        ' used.
        sql = "SELECT ReceiptItemID FROM ReceiptItems WHERE ReceiptID = " & recID
        cmd.CommandText = sql
        GetReceiptItemId = Val(cmd.ExecuteScalar & String.Empty)
        cmd.Dispose()

    End Function

#End Region

    Public Function GetDocNumber(ByVal con As OleDbConnection, ByVal docid As Integer) As String

        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        sql = "SELECT DocNumber FROM Documents WHERE DocID = " & docid
        cmd.CommandText = sql
        ' Returns text rather than a number, so a missing document gives an empty string.
        GetDocNumber = cmd.ExecuteScalar & String.Empty
        cmd.Dispose()

    End Function

    ''' <summary>
    ''' No return type is declared, so the function returns Object holding the Integer from Val,
    ''' with 0 when the code is not found.
    ''' </summary>
    Public Function GetInstrumentID(ByVal con As OleDbConnection, ByVal Inst As String)

        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim id As Integer
        Dim sql As String
        sql = "SELECT InstrumentID FROM Instruments WHERE Code = '" & SqlSafe(Inst) & "'"
        cmd.CommandText = sql
        id = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
        Return id

    End Function

    ''' <summary>
    ''' Same as GetInstrumentID but matched on Name instead of Code.
    ''' </summary>
    Public Function GetInstrumentIDFromName(ByVal con As OleDbConnection, ByVal Inst As String)

        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim id As Integer
        Dim sql As String
        sql = "SELECT InstrumentID FROM Instruments WHERE Name = '" & SqlSafe(Inst) & "'"
        cmd.CommandText = sql
        id = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
        Return id

    End Function

    Public Function GetCustomerID(ByVal con As OleDbConnection, ByVal name As String) As Integer
        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        ' Name is bracketed because it is also an SQL keyword.
        sql = "SELECT CustomerID FROM Customers WHERE [Name] = '" & SqlSafe(name) & "'"
        cmd.CommandText = sql
        GetCustomerID = Val(cmd.ExecuteScalar & String.Empty)
        cmd.Dispose()
    End Function

    Public Function GetUserID(ByVal con As OleDbConnection, ByVal User As String) As Integer

        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        sql = "SELECT UserID FROM Users WHERE UserName = '" & SqlSafe(User) & "'"
        cmd.CommandText = sql
        GetUserID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()

    End Function

    Public Function GetDeptName(ByVal con As OleDbConnection, ByVal docid As Integer) As String

        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        sql = "SELECT DeptName FROM Departments INNER JOIN Documents ON Documents.DepartmentID = Departments.DeptID WHERE DocID = " & docid
        cmd.CommandText = sql
        ' Unlike the other lookups, no empty string is appended, so a document without a matching
        ' department yields Nothing rather than "".
        GetDeptName = cmd.ExecuteScalar
        cmd.Dispose()

    End Function

    ''' <summary>
    ''' Opens its own connection to the destination database. A numeric value is looked up by
    ''' SubCode and anything else by SubdivisionName; when nothing is found a new row is inserted
    ''' under that name, with a numeric value as its SubCode too.
    ''' </summary>
    Public Function GetSubdivisionID(ByVal subdiv As String) As Integer

        Dim con As New OleDbConnection
        Dim constr As String
        Dim destDB As String = txtDestDatabase.Text & String.Empty
        Dim destServer As String = txtDestServer.Text & String.Empty

        Dim sql As String
        Dim cmd As New OleDbCommand

        ' The destination values replace placeholders in SQL_CONSTR, and a new connection is
        ' opened and closed on every call.
        constr = Replace(Replace(SQL_CONSTR, "[database]", destDB), "[server]", destServer)
        con.ConnectionString = constr
        con.Open()
        cmd.Connection = con

        ' IsNumeric picks the column: "0123" is looked up by SubCode, while "Oak Hill" is looked
        ' up by SubdivisionName.
        If IsNumeric(subdiv) Then
            sql = "Select SubdivisionID FROM Subdivisions WHERE SubCode = '" & SqlSafe(subdiv) & "'"
        Else
            sql = "SELECT SubdivisionID FROM Subdivisions WHERE SubdivisionName = '" & SqlSafe(subdiv) & "'"
        End If

        cmd.CommandText = sql
        GetSubdivisionID = Val(cmd.ExecuteScalar & "")

        ' A missing subdivision is added with 0 for Condo and JurisdictionID, and a numeric value
        ' as its SubCode, so the next lookup by code finds it. Insert errors are swallowed, so the
        ' result is whatever the follow-up lookup finds, or 0.
        If GetSubdivisionID = 0 Then
            sql = "INSERT INTO Subdivisions ([SubdivisionName], [SubCode], [Condo], [JurisdictionID]) VALUES ('" & SqlSafe(subdiv) & "', '" & If(IsNumeric(subdiv), SqlSafe(subdiv), String.Empty) & "', " & 0 & ", " & 0 & ")"
            cmd.CommandText = sql
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception

            End Try
            ' The re-read always matches on name, even for numeric input. For example, "12" with
            ' no SubCode match is inserted with SubCode "12" and found again as a subdivision
            ' named "12".
            sql = "SELECT SubdivisionID FROM Subdivisions WHERE SubdivisionName = '" & SqlSafe(subdiv) & "'"
            cmd.CommandText = sql
            GetSubdivisionID = Val(cmd.ExecuteScalar & "")
        End If

        cmd.Dispose()
        con.Close()
        con.Dispose()


    End Function

    Public Function GetConstr() As String
        ' Built from the source boxes, whereas GetSubdivisionID and HasKeyTable use the
        ' destination boxes.
        GetConstr = SQL_CONSTR
        GetConstr = GetConstr.Replace("[server]", txtSrcServer.Text)
        GetConstr = GetConstr.Replace("[database]", txtSrcDatabase.Text)
    End Function

    Public Function GetRecDate(ByVal con As OleDbConnection, ByVal docid As Integer) As String
        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        sql = "SELECT RecordDateTime FROM Documents WHERE DocID = " & docid
        cmd.CommandText = sql
        ' DateValue drops the time of day and ToString formats with the current culture, so a
        ' stored time of 14:22 on some day becomes that date alone, in local date format.
        GetRecDate = DateValue(cmd.ExecuteScalar).ToString
        cmd.Dispose()
    End Function

    Public Function GetStateFromAbbreviation(ByVal con As OleDbConnection, ByVal state As String) As String
        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        ' Returns the abbreviation exactly as stored, so it acts as an existence check limited to
        ' StateID 52 or below, with an empty string when nothing matches.
        sql = "SELECT Abbreviation FROM States WHERE Abbreviation = '" & SqlSafe(state) & "' AND StateID <= 52"
        cmd.CommandText = sql
        GetStateFromAbbreviation = cmd.ExecuteScalar() & String.Empty
        cmd.Dispose()
    End Function

    Public Function GetStateFromName(ByVal con As OleDbConnection, ByVal state As String) As String
        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        ' Maps a full name to its abbreviation under the same StateID limit.
        sql = "SELECT Abbreviation FROM States WHERE [Name] = '" & SqlSafe(state) & "' AND StateID <= 52"
        cmd.CommandText = sql
        GetStateFromName = cmd.ExecuteScalar() & String.Empty
        cmd.Dispose()
    End Function

    Public Function GetMarriagePartyState(ByVal con As OleDbConnection, ByVal state As String) As Integer
        Dim cmd As New OleDbCommand
        cmd.Connection = con
        Dim sql As String
        ' Length alone decides the column: "TX" is matched as an abbreviation, while "Texas" and
        ' any other length go by name. No StateID limit is applied here.
        If state.Length = 2 Then
            sql = "SELECT StateID FROM States WHERE Abbreviation = '" & SqlSafe(state) & "'"
        Else
            sql = "SELECT StateID FROM States WHERE [Name] = '" & SqlSafe(state) & "'"
        End If
        cmd.CommandText = sql
        Dim id As Integer = Val(cmd.ExecuteScalar & String.Empty)
        cmd.Dispose()
        Return id
    End Function

#Region " Key Table "

    Public Function HasKeyTable() As Boolean
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim rec As OleDbDataReader
        Dim srvr As String = txtDestServer.Text
        Dim db As String = txtDestDatabase.Text
        Dim constr As String = Replace(Replace(SQL_CONSTR, "[database]", db), "[server]", srvr)

        Dim sql As String
        con.ConnectionString = constr
        con.Open()
        cmd.Connection = con

        ' information_schema is read in the connected destination database, so any nonempty result
        ' means the ConversionKey table exists there.
        sql = "SELECT table_name 'TableName' FROM information_schema.tables WHERE table_name = 'ConversionKey'"
        cmd.CommandText = sql
        Dim result As String = cmd.ExecuteScalar() & String.Empty
        If Not String.IsNullOrEmpty(result) Then
            HasKeyTable = True
        Else
            HasKeyTable = False
        End If

        cmd.Dispose()
        con.Close()
        con.Dispose()
    End Function

#End Region

#Region " Helper Functions "

    Public Function SqlSafe(ByVal o As Object) As String
        ' Appending "" turns Nothing into an empty string; doubling quotes turns O'Brien into
        ' O''Brien, which SQL reads back as O'Brien inside a quoted literal.
        SqlSafe = o & ""
        SqlSafe = SqlSafe.Replace("'", "''")
    End Function

    Public Function GetMachineName() As String

        Try
            ' In Remote Desktop sessions CLIENTNAME holds the connecting client's machine name; a
            ' local console session reports "Console", which is treated as no client.
            GetMachineName = Environment.GetEnvironmentVariable("CLIENTNAME")
            If GetMachineName = "Console" Then GetMachineName = ""
        Catch ex As Exception
            GetMachineName = ""
        End Try

        ' In VB, Nothing = "" is True, so an unset variable also falls back to this machine's own
        ' name.
        If GetMachineName = "" Then
            GetMachineName = Environment.MachineName
        End If

    End Function

#End Region

    ''' <summary>
    ''' Resets the per-record fields before the next record is read: text fields become empty, and
    ''' the rest are set to Nothing, which gives each its type's default.
    ''' </summary>
    Public Sub ClearVariables()
        ' variables
        mDocType = String.Empty
        mRecNum = String.Empty
        mWorkflowID = String.Empty
        mWorkflowStatus = String.Empty
        mWfStatusDate = Nothing
        mReturnAdd1 = String.Empty
        mReturnAdd2 = String.Empty
        mReturnAdd3 = String.Empty
        mReturnAdd4 = String.Empty
        mTotalFees = Nothing
        mRecordDateTime = Nothing
        mDocDate = Nothing
        mGrantor = String.Empty
        mGrantee = String.Empty
        mPages = Nothing
        mReturnDate = Nothing
        mVersion = String.Empty
        mBook = String.Empty
        mBookPage = String.Empty
        mRelatedBookPage = String.Empty
        mImage = String.Empty
    End Sub

End Class
