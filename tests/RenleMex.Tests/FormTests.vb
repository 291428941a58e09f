''' <summary>
''' Tests that drive the program's main form through its default instance, using the shared harness
''' to click buttons and answer every dialog with OK. FormTests checks the connection test's dialog
''' message against a good and a bad source database, and that Browse copies the folder dialog's
''' path into the log box. SettingsTests sets the stored settings, or saves them with the link, and
''' then discards the default instance. The next read then builds a new form, and the test checks
''' that its load puts those values in the boxes.
''' </summary>
Public Class FormTests

    <Fact>
    Public Sub TestConnectionSaysWhetherTheSourceOpens()
        Dim frm = Form()
        ' Each expected entry is a dialog's caption, ": " and its message, as AnswerDialogs
        ' records them.
        Assert.Equal({"Connection successful: Successfully connected to database"}, AnswerDialogs(Sub() frm.btnTest.PerformClick()))
        ' Only the database name changes, so the failure message comes from the unknown catalog
        ' alone.
        frm.txtSrcDatabase.Text = "NoSuchDatabase"
        Assert.Equal({"Database or server not found: Could not connect to database"}, AnswerDialogs(Sub() frm.btnTest.PerformClick()))
    End Sub

    <Fact>
    Public Sub BrowseFillsTheLogFolder()
        Dim frm = Form()
        ' The trailing separator is trimmed so the expected text is exactly the path preset on the
        ' dialog.
        Dim folder = Path.GetTempPath().TrimEnd("/"c)
        frm.dlgFolder.SelectedPath = folder
        ' Clearing the box first means the assert can only pass if Browse wrote it.
        frm.txtLog.Text = String.Empty
        AnswerDialogs(Sub() frm.btnLogBrowse.PerformClick())
        Assert.Equal(folder, frm.txtLog.Text)
    End Sub

End Class

Public Class SettingsTests

    <Fact>
    Public Sub StartLoadsTheSavedSettingsAndSetsTheVersion()
        Dim settings = Global.RenleMex.My.MySettings.Default
        ' The values are all different, so a box filled from the wrong setting fails the assert.
        settings.SrcServer = "srcserver"
        settings.SrcDatabase = "srcdb"
        settings.ImageFolder = "/images"
        settings.DestServer = "destserver"
        settings.DestDatabase = "destdb"
        settings.LogFolder = "/logs"
        ' Setting the default instance to Nothing discards it, so the next read creates a fresh
        ' form whose load reads these settings.
        Global.RenleMex.My.MyProject.Forms.frmMain = Nothing
        Dim frm = Global.RenleMex.My.MyProject.Forms.frmMain
        frm.Show()
        Assert.Equal({"srcserver", "srcdb", "/images", "destserver", "destdb", "/logs"},
                     {frm.txtSrcServer.Text, frm.txtSrcDatabase.Text, frm.txtSrcImages.Text, frm.txtDestServer.Text, frm.txtDestDatabase.Text, frm.txtLog.Text})
        Assert.Matches("^Version \d+\.\d+", frm.lblVersion.Text)
        ' The areas group is expected to hold twelve step check boxes.
        Assert.Equal(12, frm.gbAreas.Controls.OfType(Of CheckBox)().Count())
    End Sub

    <Fact>
    Public Sub SaveSettingsLinkStoresTheBoxesForTheNextStart()
        Dim frm = Form()
        ' Only these two boxes differ from what Form() filled in, which lets the restart show that
        ' every box was stored.
        frm.txtSrcImages.Text = "/saved/images"
        frm.txtLog.Text = "/saved/logs"
        Dim link = frm.linkSaveSettings
        ' OnLinkClicked is not public, so it is invoked by reflection with the first link, raising
        ' LinkClicked as a user's click would.
        Dim messages = AnswerDialogs(Sub() GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                                         Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))}))
        Assert.Equal({"Settings Saved: Server settings were successfully saved"}, messages)

        ' What the application framework does on exit, then a new start.
        Global.RenleMex.My.MySettings.Default.Save()
        ' Reload after Save makes the restarted form read the stored values rather than the ones
        ' still held in memory.
        Global.RenleMex.My.MySettings.Default.Reload()
        Global.RenleMex.My.MyProject.Forms.frmMain = Nothing
        Dim restarted = Global.RenleMex.My.MyProject.Forms.frmMain
        restarted.Show()
        Assert.Equal({"localhost", SourceDb, "/saved/images", "localhost", DestDb, "/saved/logs"},
                     {restarted.txtSrcServer.Text, restarted.txtSrcDatabase.Text, restarted.txtSrcImages.Text, restarted.txtDestServer.Text, restarted.txtDestDatabase.Text, restarted.txtLog.Text})
    End Sub

End Class
