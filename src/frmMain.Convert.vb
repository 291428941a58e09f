' Copies reference data from a source database into a destination database, running only the steps
' whose check boxes are ticked on the form. Convert builds three connection strings from the
' server and database text boxes, opens an appending log.txt in the chosen log folder, opens the
' connections, and then runs each chosen step in a fixed order, handing the open connections to
' it. Its Finally block always flushes and closes the log, gives the form and cursor back, and
' closes every connection, even when a step throws. GetVariable normalizes one value by a
' one-letter type code and stores it in the member field picked by the field name.
' ConvertInstruments builds one instrument list from seven XML settings before storing it, and
' ConvertUsers copies XUSER rows into Users one insert at a time.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports ConversionStorage
Imports ConversionStorage.Domain

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Member Variables"

#End Region

    ''' <summary>
    ''' Two passes: the first Select rewrites value by type code, the second copies the result into
    ''' one member field. A type code other than s, x, d or n leaves value as given, and a field
    ''' name matching no case is ignored, so nothing is stored.
    ''' </summary>
    Public Sub GetVariable(ByVal field As String, ByVal value As String, ByVal type As String)

        Dim strXMLField As String = String.Empty

        'Validate the values
        Select Case type

            ' Concatenating an empty string turns a Nothing value into "" and leaves any other
            ' value as it was.
            Case "s"

                value += String.Empty

            ' Type x drops whatever was passed, so the chosen field is set to Nothing.
            Case "x"

                value = Nothing

            ' Removes the last three characters, then trims: a 10-character value keeps its first
            ' 7, less any surrounding spaces. A value shorter than three characters makes
            ' Substring throw.
            Case "d"

                value = Trim(value.Substring(0, value.Length - 3)).ToString

            ' Val reads the leading number and stops at the first character it cannot parse, and
            ' the Double is stored back as text: "12.50abc" becomes "12.5", and "" or Nothing
            ' becomes "0".
            Case "n"

                value = Val(value + String.Empty)

        End Select

        'Save the values
        Select Case field

            Case "System_DocumentType"

                mDocType = value

            Case "IdocSysProp_ReceiptNumber"

                mRecNum = value

            Case "System_IDoc_AttachmentId"

                mImage = value

            Case "System_ExternalId"

                mDocNum = value

            Case "version"

                mVersion = value

            Case "Workflow_Event_Id"

                mWorkflowID = value

            Case "wfStatus"

                mWorkflowStatus = value

            Case "wfStatusDate"

                mWfStatusDate = value

            Case "ReturnAddress1"

                mReturnAdd1 = value

            Case "ReturnAddress2"

                mReturnAdd2 = value

            Case "ReturnAddress3"

                mReturnAdd3 = value

            Case "ReturnAddress4"

                mReturnAdd4 = value

            Case "TotalFees"

                mTotalFees = value

            Case "NumPages"

                mPages = value

            Case "RecordingDate"

                mRecordDateTime = value

            Case "DocDate"

                mDocDate = value

            Case "GrantorName"

                mGrantor = value

            Case "GranteeName"

                mGrantee = value

            Case "Mailback"

                mReturnDate = value

            Case "RelatedBookPage"

                mRelatedBookPage = value

            Case "Book"

                mBook = value

            Case "BookPage"

                mBookPage = value

            Case "ScanDate"

                mScanDate = value

            Case "ScanPages"

                mScanPages = value

            Case "Comments"

                mNotes = value

        End Select

    End Sub

    ''' <summary>
    ''' Runs the whole conversion from the form's current settings. The order of the steps below is
    ''' fixed and does not follow the order in which boxes were ticked.
    ''' </summary>
    Public Sub Convert()

        Dim conDest As New OleDbConnection
        Dim conSrcDocs As New OdbcConnection
        Dim conSrc As New OleDbConnection

        Dim strDestConnectionString As String
        Dim strSrcConnectionString As String
        Dim strSrcDocConnectionString As String
        Dim strLogPath As String

        Dim strSrcServer As String = txtSrcServer.Text
        Dim strSrcDb As String = txtSrcDatabase.Text
        Dim strDestServer As String = txtDestServer.Text
        Dim strDestDb As String = txtDestDatabase.Text

        ' Both templates get the same source server and database. The OLE DB string feeds conSrc,
        ' and the DSN string feeds the ODBC connection used only for the XML document step.
        strSrcConnectionString = Replace(Replace(SQL_CONSTR, "[database]", strSrcDb), "[server]", strSrcServer)
        strSrcDocConnectionString = Replace(Replace(DSN_CONSTR, "[database]", strSrcDb), "[server]", strSrcServer)
        strDestConnectionString = Replace(Replace(SQL_CONSTR, "[database]", strDestDb), "[server]", strDestServer)
        strLogPath = Me.txtLog.Text
        ' Ensures a trailing backslash so that a folder such as logs yields logs\log.txt rather
        ' than logslog.txt.
        If Not strLogPath.EndsWith("\") Then strLogPath += "\"

        Me.Cursor = Cursors.WaitCursor
        ' SetFormState is called with False here and with True once the steps have ended.
        SetFormState(False)

        'Create the log file
        mLogFile = New System.IO.FileStream(strLogPath & "log.txt", System.IO.FileMode.Append)
        ' The stream is opened with FileMode.Append, so each run adds to the end of log.txt
        ' instead of replacing it. It is created before the Try, and WriteLogEntry writes through
        ' this writer.
        mLogWriter = New System.IO.StreamWriter(mLogFile)
        WriteLogEntry("Begin conversion [" & Now.ToShortDateString & " " & Now.ToLongTimeString & "]")

        'Open connections
        Try
            ' If any Open throws, no step runs and the Finally block still closes all three
            ' connections.
            conSrcDocs.ConnectionString = strSrcDocConnectionString
            conSrcDocs.Open()

            conDest.ConnectionString = strDestConnectionString
            conDest.Open()

            conSrc.ConnectionString = strSrcConnectionString
            conSrc.Open()

            ' DataController gets the destination server and database before any step runs.
            ' ConvertInstruments stores through DataController rather than through conDest, so
            ' this must come first.
            DataController.CreateConnectionString(txtDestServer.Text, txtDestDatabase.Text)

            If chkCust.Checked = True Then

                'Convert the customers
                WriteLogEntry("Converting customers...")
                ConvertCust(conSrc, conDest)

            End If

            If chkPartyLookup.Checked = True Then

                'Convert the party lookups
                WriteLogEntry("Converting party lookups...")
                ConvertPartyLookups(conSrc, conDest)

            End If

            If chkUsers.Checked = True Then

                'Convert the users
                WriteLogEntry("Converting users...")
                ConvertUsers(conSrc, conDest)

            End If

            If chkSubdiv.Checked = True Then

                WriteLogEntry("Converting subdivisions...")
                ConvertSubdiv(conSrc, conDest)

            End If

            If chkInst.Checked = True Then

                WriteLogEntry("ConvertingInstruments...")
                ConvertInstruments(conSrc, conDest)

            End If

            ' Documents, parties, legals and assessor numbers share one pass. Ticking any of the
            ' four runs ConvertXMLDocs once, and only the ticked ones get a log line.
            If chkDocs.Checked = True Or chkParties.Checked = True Or chkLegals.Checked = True Or chkAssessorNumbers.Checked = True Then

                If chkDocs.Checked = True Then

                    WriteLogEntry("Converting documents...")

                End If

                If chkParties.Checked = True Then

                    WriteLogEntry("Converting parties...")

                End If

                If chkLegals.Checked = True Then

                    WriteLogEntry("Converting legals...")

                End If

                If chkAssessorNumbers.Checked = True Then

                    WriteLogEntry("Converting assessor numbers...")

                End If

                ' This is the only step given the ODBC connection instead of conSrc.
                ConvertXMLDocs(conSrcDocs, conDest)

            End If

            If chkMarriage.Checked = True Then

                WriteLogEntry("Converting marriage license applications...")
                ConvertMarriageApps(conSrc, conDest)

            End If

            If chkRelated.Checked = True Then

                'Convert the related docs ======================================================================================
                WriteLogEntry("Converting related docs...")
                ConvertRelatedDocs(conSrc, conDest)

            End If

            If chkImages.Checked = True Then

                'Convert the images =============================================================================================
                WriteLogEntry("Converting images...")
                ConvertAllImages(conSrc, conDest)

            End If

            ' The two trailing newlines leave a gap between runs in the appended log.
            WriteLogEntry("End conversion [" & Now.ToShortDateString & " " & Now.ToLongTimeString & "]" & Environment.NewLine & Environment.NewLine)
        Finally
            ' A step that fails still closes the log and the connections and gives the form back.
            mLogWriter.Flush()
            mLogWriter.Close()

            Cursor = Cursors.Default
            SetFormState(True)

            conSrcDocs.Close()
            conSrcDocs.Dispose()
            conDest.Close()
            conDest.Dispose()
            conSrc.Close()
            conSrc.Dispose()
        End Try

        ' Reached only if no step threw. An exception passes through the Finally block and skips
        ' this status and the message box.
        UpdateStatus("Conversion complete!", True)
        MessageBox.Show("Done")

    End Sub

#Region "Conversion"

    ''' <summary>
    ''' Reads seven SETTINGXML entries in turn and turns each subtype into an Instrument. BookTypeID
    ''' runs 1 to 7 in the order the settings are read. Nothing reaches the destination until every
    ''' setting has been read.
    ''' </summary>
    Public Sub ConvertInstruments(ByVal conSrc As OleDbConnection, ByVal conDest As OleDbConnection)

        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New OleDbCommand

        Dim strCode As String
        Dim parser As XmlConverter
        Dim lstInstruments As List(Of Instrument)
        Dim strName As String
        Dim strSQL As String
        Dim bytXml As Byte()

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        'Commercial / mining
        strSQL = "SELECT XMLDOCUMENT FROM SETTINGXML WHERE SETTINGNAME = 'empire.idoc.doctype.ComMin'"
        cmdSrc.CommandText = strSQL
        ' ExecuteScalar returns the XMLDOCUMENT column of the first matching row, cast to a byte
        ' array for XmlConverter.
        bytXml = CType(cmdSrc.ExecuteScalar, Byte())
        parser = New XmlConverter(bytXml)
        ' Selects the id and desc attributes of every subtype element under subDocTypes. The query
        ' is lazy and runs when the For Each below enumerates it.
        Dim subtypes = From s In parser.Elements.<subDocTypes>.<subtype> Select Id = s.@id, Value = s.@desc

        lstInstruments = New List(Of Instrument)
        strCode = String.Empty
        strName = String.Empty

        For Each subtype In subtypes
            strName = subtype.Value
            ' A desc over 50 characters is logged in full and then cut to its first 50 characters;
            ' for example, a 62-character desc keeps characters 1 to 50.
            If strName.Length > 50 Then
                WriteLogEntry("Truncating instrument " & strName)
                strName = strName.Substring(0, 50)
            End If
            strCode = subtype.Id
            ' Codes in this first setting may be up to 15 characters, while the other six settings
            ' cut codes at 10. The log line shows the code before it is cut.
            If strCode.Length > 15 Then
                WriteLogEntry("Truncating code for instrument " & strName & ": " & strCode)
                strCode = strCode.Substring(0, 15)
            End If
            lstInstruments.Add(New Instrument With {.Code = strCode, .Name = strName, .BookTypeID = 1})
        Next

        'General records
        strSQL = "SELECT XMLDOCUMENT FROM SETTINGXML WHERE SETTINGNAME = 'empire.idoc.doctype.GenRec'"
        cmdSrc.CommandText = strSQL
        bytXml = CType(cmdSrc.ExecuteScalar, Byte())
        parser = New XmlConverter(bytXml)
        ' Reassigning the same variable works because each query yields an anonymous type with the
        ' same member names, types and order, which the language treats as one type.
        subtypes = From s In parser.Elements.<subDocTypes>.<subtype> Select Id = s.@id, Value = s.@desc

        For Each subtype In subtypes
            strName = subtype.Value
            If strName.Length > 50 Then
                WriteLogEntry("Truncating instrument " & strName)
                strName = strName.Substring(0, 50)
            End If
            strCode = subtype.Id
            ' From here on the code limit is 10, so an 11-character id keeps its first 10
            ' characters.
            If strCode.Length > 10 Then
                WriteLogEntry("Truncating code for instrument " & strName & ": " & strCode)
                strCode = strCode.Substring(0, 10)
            End If
            lstInstruments.Add(New Instrument With {.Code = strCode, .Name = strName, .BookTypeID = 2})
        Next

        'General records - confidential
        strSQL = "SELECT XMLDOCUMENT FROM SETTINGXML WHERE SETTINGNAME = 'empire.idoc.doctype.GenRecConf'"
        cmdSrc.CommandText = strSQL
        bytXml = CType(cmdSrc.ExecuteScalar, Byte())
        parser = New XmlConverter(bytXml)
        subtypes = From s In parser.Elements.<subDocTypes>.<subtype> Select Id = s.@id, Value = s.@desc

        For Each subtype In subtypes
            strName = subtype.Value
            If strName.Length > 50 Then
                WriteLogEntry("Truncating instrument " & strName)
                strName = strName.Substring(0, 50)
            End If
            strCode = subtype.Id
            If strCode.Length > 10 Then
                WriteLogEntry("Truncating code for instrument " & strName & ": " & strCode)
                strCode = strCode.Substring(0, 10)
            End If
            lstInstruments.Add(New Instrument With {.Code = strCode, .Name = strName, .BookTypeID = 3})
        Next

        'MA
        strSQL = "SELECT XMLDOCUMENT FROM SETTINGXML WHERE SETTINGNAME = 'empire.idoc.doctype.MA'"
        cmdSrc.CommandText = strSQL
        bytXml = CType(cmdSrc.ExecuteScalar, Byte())
        parser = New XmlConverter(bytXml)
        subtypes = From s In parser.Elements.<subDocTypes>.<subtype> Select Id = s.@id, Value = s.@desc

        For Each subtype In subtypes
            strName = subtype.Value
            If strName.Length > 50 Then
                WriteLogEntry("Truncating instrument " & strName)
                strName = strName.Substring(0, 50)
            End If
            strCode = subtype.Id
            If strCode.Length > 10 Then
                WriteLogEntry("Truncating code for instrument " & strName & ": " & strCode)
                strCode = strCode.Substring(0, 10)
            End If
            lstInstruments.Add(New Instrument With {.Code = strCode, .Name = strName, .BookTypeID = 4})
        Next

        'Marriage
        strSQL = "SELECT XMLDOCUMENT FROM SETTINGXML WHERE SETTINGNAME = 'empire.idoc.doctype.MARR'"
        cmdSrc.CommandText = strSQL
        bytXml = CType(cmdSrc.ExecuteScalar, Byte())
        parser = New XmlConverter(bytXml)
        subtypes = From s In parser.Elements.<subDocTypes>.<subtype> Select Id = s.@id, Value = s.@desc

        For Each subtype In subtypes
            strName = subtype.Value
            If strName.Length > 50 Then
                WriteLogEntry("Truncating instrument " & strName)
                strName = strName.Substring(0, 50)
            End If
            strCode = subtype.Id
            If strCode.Length > 10 Then
                WriteLogEntry("Truncating code for instrument " & strName & ": " & strCode)
                strCode = strCode.Substring(0, 10)
            End If
            lstInstruments.Add(New Instrument With {.Code = strCode, .Name = strName, .BookTypeID = 5})
        Next

        'Plats
        strSQL = "SELECT XMLDOCUMENT FROM SETTINGXML WHERE SETTINGNAME = 'empire.idoc.doctype.PLAT'"
        cmdSrc.CommandText = strSQL
        bytXml = CType(cmdSrc.ExecuteScalar, Byte())
        parser = New XmlConverter(bytXml)
        subtypes = From s In parser.Elements.<subDocTypes>.<subtype> Select Id = s.@id, Value = s.@desc

        For Each subtype In subtypes
            strName = subtype.Value
            If strName.Length > 50 Then
                WriteLogEntry("Truncating instrument " & strName)
                strName = strName.Substring(0, 50)
            End If
            strCode = subtype.Id
            If strCode.Length > 10 Then
                WriteLogEntry("Truncating code for instrument " & strName & ": " & strCode)
                strCode = strCode.Substring(0, 10)
            End If
            lstInstruments.Add(New Instrument With {.Code = strCode, .Name = strName, .BookTypeID = 6})
        Next

        'Title applications
        strSQL = "SELECT XMLDOCUMENT FROM SETTINGXML WHERE SETTINGNAME = 'empire.idoc.doctype.TitleApp'"
        cmdSrc.CommandText = strSQL
        bytXml = CType(cmdSrc.ExecuteScalar, Byte())
        parser = New XmlConverter(bytXml)
        subtypes = From s In parser.Elements.<subDocTypes>.<subtype> Select Id = s.@id, Value = s.@desc

        For Each subtype In subtypes
            strName = subtype.Value
            If strName.Length > 50 Then
                WriteLogEntry("Truncating instrument " & strName)
                strName = strName.Substring(0, 50)
            End If
            strCode = subtype.Id
            If strCode.Length > 10 Then
                WriteLogEntry("Truncating code for instrument " & strName & ": " & strCode)
                strCode = strCode.Substring(0, 10)
            End If
            lstInstruments.Add(New Instrument With {.Code = strCode, .Name = strName, .BookTypeID = 7})
        Next

        ' All instruments from the seven settings are stored in one call. If any earlier read or
        ' parse throws, the method exits before this line and none are stored.
        DataController.Instruments.StoreInstruments(lstInstruments)

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Streams every XUSER row and inserts one Users row per source row. A failed insert is logged
    ''' and skipped, so the remaining users are still copied.
    ''' </summary>
    Public Sub ConvertUsers(ByVal conSrc As OleDbConnection, ByVal conDest As OleDbConnection)

        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New OleDbCommand

        Dim daSrc As New OleDbDataAdapter
        Dim drSrc As OleDbDataReader

        Dim dtSrc As New DataTable

        Dim strUserName As String
        Dim strFullName As String
        Dim strPassword As String
        Dim intActive As Integer

        Dim strSQL As String = String.Empty

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        strSQL = "SELECT * FROM XUSER"
        cmdSrc.CommandText = strSQL
        ' The reader stays open on conSrc while inserts run on conDest. Because these are two
        ' separate connections, the reader does not block the inserts.
        drSrc = cmdSrc.ExecuteReader

        While drSrc.Read

            ' Appending String.Empty turns a null column into "", so Length can be checked. User
            ' names longer than 20 characters are logged and cut to 20.
            strUserName = drSrc.Item("USERID") & String.Empty
            If strUserName.Length > 20 Then
                WriteLogEntry("Truncating user name :" & strUserName)
                strUserName = strUserName.Substring(0, 20)
            End If
            strFullName = drSrc.Item("USERNAME") & String.Empty
            strPassword = drSrc.Item("PASSWORD") & String.Empty
            ' Val of an empty or null ACTIVE gives 0, and "1" gives 1.
            intActive = Val(drSrc.Item("ACTIVE") & "")

            UpdateStatus("Converting users " & strUserName, False)

            ' OLE DB matches ? placeholders by position, not by the parameter names below, so the
            ' AddWithValue calls must stay in the column order of this statement. The parameters
            ' are cleared and rebuilt for each row.
            strSQL = "INSERT INTO Users ([UserName], [FullName], [Password], [CashdrawerID], [Active]) VALUES (?, ?, ?, ?, ?)"
            cmdDest.CommandText = strSQL
            cmdDest.Parameters.Clear()
            cmdDest.Parameters.AddWithValue("@UserName", strUserName)
            cmdDest.Parameters.AddWithValue("@FullName", strFullName)
            cmdDest.Parameters.AddWithValue("@Password", strPassword)
            ' Every converted user gets cash drawer 1, whatever the source row holds.
            cmdDest.Parameters.AddWithValue("@CashdrawerID", 1)
            cmdDest.Parameters.AddWithValue("@Active", intActive)
            ' Only the user name is logged on failure, not the exception text, and the loop moves
            ' on to the next row.
            Try
                cmdDest.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogEntry("Exception occurred writing user " & strUserName)

            End Try

        End While
        drSrc.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

#End Region

End Class
