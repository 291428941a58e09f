Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.gbSource = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtSrcServer = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtSrcDatabase = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtSrcImages = New System.Windows.Forms.TextBox()
        Me.btnSrcBrowse = New System.Windows.Forms.Button()
        Me.gbDest = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtDestServer = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtDestDatabase = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.btnLogBrowse = New System.Windows.Forms.Button()
        Me.gbAreas = New System.Windows.Forms.GroupBox()
        Me.chkCust = New System.Windows.Forms.CheckBox()
        Me.chkPartyLookup = New System.Windows.Forms.CheckBox()
        Me.chkUsers = New System.Windows.Forms.CheckBox()
        Me.chkSubdiv = New System.Windows.Forms.CheckBox()
        Me.chkInst = New System.Windows.Forms.CheckBox()
        Me.chkDocs = New System.Windows.Forms.CheckBox()
        Me.chkParties = New System.Windows.Forms.CheckBox()
        Me.chkLegals = New System.Windows.Forms.CheckBox()
        Me.chkAssessorNumbers = New System.Windows.Forms.CheckBox()
        Me.chkMarriage = New System.Windows.Forms.CheckBox()
        Me.chkRelated = New System.Windows.Forms.CheckBox()
        Me.chkImages = New System.Windows.Forms.CheckBox()
        Me.gbImages = New System.Windows.Forms.GroupBox()
        Me.radMove = New System.Windows.Forms.RadioButton()
        Me.radCopy = New System.Windows.Forms.RadioButton()
        Me.radCopySkip = New System.Windows.Forms.RadioButton()
        Me.gbRun = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtStartID = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtQty = New System.Windows.Forms.TextBox()
        Me.btnConvert = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnTest = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.linkSaveSettings = New System.Windows.Forms.LinkLabel()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.dlgFolder = New System.Windows.Forms.FolderBrowserDialog()
        Me.gbSource.SuspendLayout()
        Me.gbDest.SuspendLayout()
        Me.gbAreas.SuspendLayout()
        Me.gbImages.SuspendLayout()
        Me.gbRun.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbSource
        '
        Me.gbSource.Controls.Add(Me.Label1)
        Me.gbSource.Controls.Add(Me.txtSrcServer)
        Me.gbSource.Controls.Add(Me.Label2)
        Me.gbSource.Controls.Add(Me.txtSrcDatabase)
        Me.gbSource.Controls.Add(Me.Label3)
        Me.gbSource.Controls.Add(Me.txtSrcImages)
        Me.gbSource.Controls.Add(Me.btnSrcBrowse)
        Me.gbSource.Location = New System.Drawing.Point(12, 12)
        Me.gbSource.Size = New System.Drawing.Size(300, 115)
        Me.gbSource.Text = "Source"
        Me.gbSource.TabIndex = 0
        Me.gbSource.Name = "gbSource"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(10, 25)
        Me.Label1.Size = New System.Drawing.Size(65, 13)
        Me.Label1.Text = "Server:"
        Me.Label1.Name = "Label1"
        '
        'txtSrcServer
        '
        Me.txtSrcServer.Location = New System.Drawing.Point(80, 22)
        Me.txtSrcServer.Size = New System.Drawing.Size(205, 20)
        Me.txtSrcServer.TabIndex = 1
        Me.txtSrcServer.Name = "txtSrcServer"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(10, 53)
        Me.Label2.Size = New System.Drawing.Size(65, 13)
        Me.Label2.Text = "Database:"
        Me.Label2.Name = "Label2"
        '
        'txtSrcDatabase
        '
        Me.txtSrcDatabase.Location = New System.Drawing.Point(80, 50)
        Me.txtSrcDatabase.Size = New System.Drawing.Size(205, 20)
        Me.txtSrcDatabase.TabIndex = 2
        Me.txtSrcDatabase.Name = "txtSrcDatabase"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(10, 81)
        Me.Label3.Size = New System.Drawing.Size(65, 13)
        Me.Label3.Text = "Images:"
        Me.Label3.Name = "Label3"
        '
        'txtSrcImages
        '
        Me.txtSrcImages.Location = New System.Drawing.Point(80, 78)
        Me.txtSrcImages.Size = New System.Drawing.Size(170, 20)
        Me.txtSrcImages.TabIndex = 3
        Me.txtSrcImages.Name = "txtSrcImages"
        '
        'btnSrcBrowse
        '
        Me.btnSrcBrowse.Location = New System.Drawing.Point(255, 76)
        Me.btnSrcBrowse.Size = New System.Drawing.Size(30, 23)
        Me.btnSrcBrowse.Text = "..."
        Me.btnSrcBrowse.TabIndex = 4
        Me.btnSrcBrowse.Name = "btnSrcBrowse"
        '
        'gbDest
        '
        Me.gbDest.Controls.Add(Me.Label4)
        Me.gbDest.Controls.Add(Me.txtDestServer)
        Me.gbDest.Controls.Add(Me.Label5)
        Me.gbDest.Controls.Add(Me.txtDestDatabase)
        Me.gbDest.Controls.Add(Me.Label6)
        Me.gbDest.Controls.Add(Me.txtLog)
        Me.gbDest.Controls.Add(Me.btnLogBrowse)
        Me.gbDest.Location = New System.Drawing.Point(324, 12)
        Me.gbDest.Size = New System.Drawing.Size(300, 115)
        Me.gbDest.Text = "Destination"
        Me.gbDest.TabIndex = 1
        Me.gbDest.Name = "gbDest"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(10, 25)
        Me.Label4.Size = New System.Drawing.Size(65, 13)
        Me.Label4.Text = "Server:"
        Me.Label4.Name = "Label4"
        '
        'txtDestServer
        '
        Me.txtDestServer.Location = New System.Drawing.Point(80, 22)
        Me.txtDestServer.Size = New System.Drawing.Size(205, 20)
        Me.txtDestServer.TabIndex = 1
        Me.txtDestServer.Name = "txtDestServer"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(10, 53)
        Me.Label5.Size = New System.Drawing.Size(65, 13)
        Me.Label5.Text = "Database:"
        Me.Label5.Name = "Label5"
        '
        'txtDestDatabase
        '
        Me.txtDestDatabase.Location = New System.Drawing.Point(80, 50)
        Me.txtDestDatabase.Size = New System.Drawing.Size(205, 20)
        Me.txtDestDatabase.TabIndex = 2
        Me.txtDestDatabase.Name = "txtDestDatabase"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(10, 81)
        Me.Label6.Size = New System.Drawing.Size(65, 13)
        Me.Label6.Text = "Log folder:"
        Me.Label6.Name = "Label6"
        '
        'txtLog
        '
        Me.txtLog.Location = New System.Drawing.Point(80, 78)
        Me.txtLog.Size = New System.Drawing.Size(170, 20)
        Me.txtLog.TabIndex = 3
        Me.txtLog.Name = "txtLog"
        '
        'btnLogBrowse
        '
        Me.btnLogBrowse.Location = New System.Drawing.Point(255, 76)
        Me.btnLogBrowse.Size = New System.Drawing.Size(30, 23)
        Me.btnLogBrowse.Text = "..."
        Me.btnLogBrowse.TabIndex = 4
        Me.btnLogBrowse.Name = "btnLogBrowse"
        '
        'gbAreas
        '
        Me.gbAreas.Controls.Add(Me.chkCust)
        Me.gbAreas.Controls.Add(Me.chkPartyLookup)
        Me.gbAreas.Controls.Add(Me.chkUsers)
        Me.gbAreas.Controls.Add(Me.chkSubdiv)
        Me.gbAreas.Controls.Add(Me.chkInst)
        Me.gbAreas.Controls.Add(Me.chkDocs)
        Me.gbAreas.Controls.Add(Me.chkParties)
        Me.gbAreas.Controls.Add(Me.chkLegals)
        Me.gbAreas.Controls.Add(Me.chkAssessorNumbers)
        Me.gbAreas.Controls.Add(Me.chkMarriage)
        Me.gbAreas.Controls.Add(Me.chkRelated)
        Me.gbAreas.Controls.Add(Me.chkImages)
        Me.gbAreas.Location = New System.Drawing.Point(12, 135)
        Me.gbAreas.Size = New System.Drawing.Size(400, 130)
        Me.gbAreas.Text = "Convert"
        Me.gbAreas.TabIndex = 2
        Me.gbAreas.Name = "gbAreas"
        '
        'chkCust
        '
        Me.chkCust.AutoSize = True
        Me.chkCust.Location = New System.Drawing.Point(10, 22)
        Me.chkCust.Size = New System.Drawing.Size(125, 17)
        Me.chkCust.Text = "Customers"
        Me.chkCust.TabIndex = 0
        Me.chkCust.Name = "chkCust"
        '
        'chkPartyLookup
        '
        Me.chkPartyLookup.AutoSize = True
        Me.chkPartyLookup.Location = New System.Drawing.Point(10, 47)
        Me.chkPartyLookup.Size = New System.Drawing.Size(125, 17)
        Me.chkPartyLookup.Text = "Party lookups"
        Me.chkPartyLookup.TabIndex = 1
        Me.chkPartyLookup.Name = "chkPartyLookup"
        '
        'chkUsers
        '
        Me.chkUsers.AutoSize = True
        Me.chkUsers.Location = New System.Drawing.Point(10, 72)
        Me.chkUsers.Size = New System.Drawing.Size(125, 17)
        Me.chkUsers.Text = "Users"
        Me.chkUsers.TabIndex = 2
        Me.chkUsers.Name = "chkUsers"
        '
        'chkSubdiv
        '
        Me.chkSubdiv.AutoSize = True
        Me.chkSubdiv.Location = New System.Drawing.Point(10, 97)
        Me.chkSubdiv.Size = New System.Drawing.Size(125, 17)
        Me.chkSubdiv.Text = "Subdivisions"
        Me.chkSubdiv.TabIndex = 3
        Me.chkSubdiv.Name = "chkSubdiv"
        '
        'chkInst
        '
        Me.chkInst.AutoSize = True
        Me.chkInst.Location = New System.Drawing.Point(140, 22)
        Me.chkInst.Size = New System.Drawing.Size(125, 17)
        Me.chkInst.Text = "Instruments"
        Me.chkInst.TabIndex = 4
        Me.chkInst.Name = "chkInst"
        '
        'chkDocs
        '
        Me.chkDocs.AutoSize = True
        Me.chkDocs.Location = New System.Drawing.Point(140, 47)
        Me.chkDocs.Size = New System.Drawing.Size(125, 17)
        Me.chkDocs.Text = "Documents"
        Me.chkDocs.TabIndex = 5
        Me.chkDocs.Name = "chkDocs"
        '
        'chkParties
        '
        Me.chkParties.AutoSize = True
        Me.chkParties.Location = New System.Drawing.Point(140, 72)
        Me.chkParties.Size = New System.Drawing.Size(125, 17)
        Me.chkParties.Text = "Parties"
        Me.chkParties.TabIndex = 6
        Me.chkParties.Name = "chkParties"
        '
        'chkLegals
        '
        Me.chkLegals.AutoSize = True
        Me.chkLegals.Location = New System.Drawing.Point(140, 97)
        Me.chkLegals.Size = New System.Drawing.Size(125, 17)
        Me.chkLegals.Text = "Legals"
        Me.chkLegals.TabIndex = 7
        Me.chkLegals.Name = "chkLegals"
        '
        'chkAssessorNumbers
        '
        Me.chkAssessorNumbers.AutoSize = True
        Me.chkAssessorNumbers.Location = New System.Drawing.Point(270, 22)
        Me.chkAssessorNumbers.Size = New System.Drawing.Size(125, 17)
        Me.chkAssessorNumbers.Text = "Assessor numbers"
        Me.chkAssessorNumbers.TabIndex = 8
        Me.chkAssessorNumbers.Name = "chkAssessorNumbers"
        '
        'chkMarriage
        '
        Me.chkMarriage.AutoSize = True
        Me.chkMarriage.Location = New System.Drawing.Point(270, 47)
        Me.chkMarriage.Size = New System.Drawing.Size(125, 17)
        Me.chkMarriage.Text = "Marriage licenses"
        Me.chkMarriage.TabIndex = 9
        Me.chkMarriage.Name = "chkMarriage"
        '
        'chkRelated
        '
        Me.chkRelated.AutoSize = True
        Me.chkRelated.Location = New System.Drawing.Point(270, 72)
        Me.chkRelated.Size = New System.Drawing.Size(125, 17)
        Me.chkRelated.Text = "Related documents"
        Me.chkRelated.TabIndex = 10
        Me.chkRelated.Name = "chkRelated"
        '
        'chkImages
        '
        Me.chkImages.AutoSize = True
        Me.chkImages.Location = New System.Drawing.Point(270, 97)
        Me.chkImages.Size = New System.Drawing.Size(125, 17)
        Me.chkImages.Text = "Images"
        Me.chkImages.TabIndex = 11
        Me.chkImages.Name = "chkImages"
        '
        'gbImages
        '
        Me.gbImages.Controls.Add(Me.radMove)
        Me.gbImages.Controls.Add(Me.radCopy)
        Me.gbImages.Controls.Add(Me.radCopySkip)
        Me.gbImages.Location = New System.Drawing.Point(424, 135)
        Me.gbImages.Size = New System.Drawing.Size(200, 130)
        Me.gbImages.Text = "Images"
        Me.gbImages.TabIndex = 3
        Me.gbImages.Name = "gbImages"
        '
        'radMove
        '
        Me.radMove.AutoSize = True
        Me.radMove.Location = New System.Drawing.Point(10, 22)
        Me.radMove.Size = New System.Drawing.Size(180, 17)
        Me.radMove.Text = "Move images"
        Me.radMove.TabIndex = 0
        Me.radMove.Name = "radMove"
        '
        'radCopy
        '
        Me.radCopy.AutoSize = True
        Me.radCopy.Location = New System.Drawing.Point(10, 47)
        Me.radCopy.Size = New System.Drawing.Size(180, 17)
        Me.radCopy.Text = "Copy images"
        Me.radCopy.TabIndex = 1
        Me.radCopy.Checked = True
        Me.radCopy.Name = "radCopy"
        '
        'radCopySkip
        '
        Me.radCopySkip.AutoSize = True
        Me.radCopySkip.Location = New System.Drawing.Point(10, 72)
        Me.radCopySkip.Size = New System.Drawing.Size(180, 17)
        Me.radCopySkip.Text = "Copy, skip existing files"
        Me.radCopySkip.TabIndex = 2
        Me.radCopySkip.Name = "radCopySkip"
        '
        'gbRun
        '
        Me.gbRun.Controls.Add(Me.Label7)
        Me.gbRun.Controls.Add(Me.txtStartID)
        Me.gbRun.Controls.Add(Me.Label8)
        Me.gbRun.Controls.Add(Me.txtQty)
        Me.gbRun.Controls.Add(Me.btnConvert)
        Me.gbRun.Location = New System.Drawing.Point(12, 273)
        Me.gbRun.Size = New System.Drawing.Size(400, 55)
        Me.gbRun.Text = "Run"
        Me.gbRun.TabIndex = 4
        Me.gbRun.Name = "gbRun"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(10, 24)
        Me.Label7.Size = New System.Drawing.Size(50, 13)
        Me.Label7.Text = "Start ID:"
        Me.Label7.Name = "Label7"
        '
        'txtStartID
        '
        Me.txtStartID.Location = New System.Drawing.Point(65, 21)
        Me.txtStartID.Size = New System.Drawing.Size(100, 20)
        Me.txtStartID.TabIndex = 0
        Me.txtStartID.Name = "txtStartID"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(175, 24)
        Me.Label8.Size = New System.Drawing.Size(30, 13)
        Me.Label8.Text = "Qty:"
        Me.Label8.Name = "Label8"
        '
        'txtQty
        '
        Me.txtQty.Location = New System.Drawing.Point(210, 21)
        Me.txtQty.Size = New System.Drawing.Size(80, 20)
        Me.txtQty.TabIndex = 1
        Me.txtQty.Text = "ALL"
        Me.txtQty.Name = "txtQty"
        '
        'btnConvert
        '
        Me.btnConvert.Location = New System.Drawing.Point(305, 19)
        Me.btnConvert.Size = New System.Drawing.Size(85, 23)
        Me.btnConvert.Text = "Convert"
        Me.btnConvert.TabIndex = 2
        Me.btnConvert.Name = "btnConvert"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnTest)
        Me.GroupBox1.Location = New System.Drawing.Point(424, 273)
        Me.GroupBox1.Size = New System.Drawing.Size(200, 55)
        Me.GroupBox1.Text = "Source connection"
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.Name = "GroupBox1"
        '
        'btnTest
        '
        Me.btnTest.Location = New System.Drawing.Point(10, 19)
        Me.btnTest.Size = New System.Drawing.Size(180, 23)
        Me.btnTest.Text = "Test connection"
        Me.btnTest.TabIndex = 0
        Me.btnTest.Name = "btnTest"
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(12, 340)
        Me.lblStatus.Size = New System.Drawing.Size(612, 20)
        Me.lblStatus.Text = "Ready"
        Me.lblStatus.Name = "lblStatus"
        '
        'linkSaveSettings
        '
        Me.linkSaveSettings.Location = New System.Drawing.Point(12, 368)
        Me.linkSaveSettings.Size = New System.Drawing.Size(100, 13)
        Me.linkSaveSettings.Text = "Save settings"
        Me.linkSaveSettings.TabIndex = 6
        Me.linkSaveSettings.Name = "linkSaveSettings"
        '
        'lblVersion
        '
        Me.lblVersion.Location = New System.Drawing.Point(424, 368)
        Me.lblVersion.Size = New System.Drawing.Size(200, 13)
        Me.lblVersion.Text = "Version"
        Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblVersion.Name = "lblVersion"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(636, 392)
        Me.Controls.Add(Me.gbSource)
        Me.Controls.Add(Me.gbDest)
        Me.Controls.Add(Me.gbAreas)
        Me.Controls.Add(Me.gbImages)
        Me.Controls.Add(Me.gbRun)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.linkSaveSettings)
        Me.Controls.Add(Me.lblVersion)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RenleMex Data Conversion"
        Me.gbSource.ResumeLayout(False)
        Me.gbSource.PerformLayout()
        Me.gbDest.ResumeLayout(False)
        Me.gbDest.PerformLayout()
        Me.gbAreas.ResumeLayout(False)
        Me.gbAreas.PerformLayout()
        Me.gbImages.ResumeLayout(False)
        Me.gbImages.PerformLayout()
        Me.gbRun.ResumeLayout(False)
        Me.gbRun.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
