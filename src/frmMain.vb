' Declares the main window of a data conversion tool: its controls, connection string templates
' and the state that one conversion run shares. The controls are declared WithEvents, so handlers
' elsewhere in the class can bind to them with Handles clauses. The connection strings carry
' bracketed placeholders such as [server] and [database] that must be replaced before a connection
' is opened. Friend fields hold the values of the document record currently being converted, so
' other code in the assembly can read and set them between steps.
Imports System.IO
Imports System.Math
Imports System.Data.OleDb
Imports ConversionStorage.SharedFunctions
Imports ConversionStorage.SharedConstants

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Each control stays Nothing until InitializeComponent assigns it, so no handler or method
    ''' should touch one before the constructor finishes.
    ''' </summary>
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents gbSource As System.Windows.Forms.GroupBox
    Friend WithEvents gbDest As System.Windows.Forms.GroupBox
    Friend WithEvents gbAreas As System.Windows.Forms.GroupBox
    Friend WithEvents gbImages As System.Windows.Forms.GroupBox
    Friend WithEvents gbRun As System.Windows.Forms.GroupBox
    Friend WithEvents btnConvert As System.Windows.Forms.Button
    Friend WithEvents linkSaveSettings As System.Windows.Forms.LinkLabel
    Friend WithEvents txtSrcImages As System.Windows.Forms.TextBox
    Friend WithEvents txtSrcDatabase As System.Windows.Forms.TextBox
    Friend WithEvents txtSrcServer As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtDestServer As System.Windows.Forms.TextBox
    Friend WithEvents txtDestDatabase As System.Windows.Forms.TextBox
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnSrcBrowse As System.Windows.Forms.Button
    Friend WithEvents btnLogBrowse As System.Windows.Forms.Button
    Friend WithEvents chkImages As System.Windows.Forms.CheckBox
    Friend WithEvents chkRelated As System.Windows.Forms.CheckBox
    Friend WithEvents chkLegals As System.Windows.Forms.CheckBox
    Friend WithEvents chkParties As System.Windows.Forms.CheckBox
    Friend WithEvents chkSubdiv As System.Windows.Forms.CheckBox
    Friend WithEvents chkCust As System.Windows.Forms.CheckBox
    Friend WithEvents chkUsers As System.Windows.Forms.CheckBox
    Friend WithEvents chkDocs As System.Windows.Forms.CheckBox
    Friend WithEvents chkInst As System.Windows.Forms.CheckBox
    Friend WithEvents radMove As System.Windows.Forms.RadioButton
    Friend WithEvents radCopySkip As System.Windows.Forms.RadioButton
    Friend WithEvents radCopy As System.Windows.Forms.RadioButton
    Friend WithEvents txtStartID As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents dlgFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents chkPartyLookup As System.Windows.Forms.CheckBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents txtQty As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents chkAssessorNumbers As System.Windows.Forms.CheckBox
    Friend WithEvents chkMarriage As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnTest As System.Windows.Forms.Button

    'database connection string constants
    Private Const SQL_CONSTR As String = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"
    ''' <summary>
    ''' Unlike SQL_CONSTR, this template uses a SQL login instead of integrated security and fixes
    ''' the data source, so only [database] is filled in.
    ''' </summary>
    Private Const SQL_ADMIN As String = "Provider=SQLOLEDB.1;Persist Security Info=False;Data Source=192.168.96.64;Initial Catalog=[database];User Id=sa;Password=<password>;"
    Private Const SQL_CLIENT As String = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
    ''' <summary>
    ''' Both placeholders are joined with a backslash, so FilePath "C:\data" and Database "x.mdb"
    ''' yield Data Source=C:\data\x.mdb.
    ''' </summary>
    Private Const JET_CONSTR As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=[FilePath]\[Database];"
    ''' <summary>
    ''' Ends at "dbq=", so the directory holding the text files has to be appended to this string.
    ''' </summary>
    Private Const TEXT_CONSTR As String = "Driver={Microsoft Text-Treiber (*.txt; *.csv)};dbq="
    ''' <summary>
    ''' Like the text driver string, this one ends at "Dbq=" and needs the folder of the .dbf files
    ''' appended.
    ''' </summary>
    Private Const VFP_CONSTR As String = "Driver={Microsoft dBASE Driver (*.dbf)};DriverID=277;Dbq="
    ''' <summary>
    ''' The data directory is fixed in this string and has no placeholder to replace.
    ''' </summary>
    Private Const VFP_OLEDB_CONSTR As String = "Provider=vfpoledb;Data Source=C:\MyDataDirectory\;Collating Sequence=general;"
    ''' <summary>
    ''' Only the host and service name are placeholders; the port and user are fixed.
    ''' </summary>
    Private Const ORCL_CONSTR As String = "Data Source=(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST=[server])(PORT=1521)))(CONNECT_DATA=(SERVER=DEDICATED)(SERVICE_NAME=[database])));User Id=RECORDER;Password=<password>;"
    ''' <summary>
    ''' Relies on a data source name that is already configured on the machine, so no server or
    ''' database is substituted here.
    ''' </summary>
    Private Const DSN_CONSTR As String = "DSN=RECO;Uid=RECORDER;Pwd=<password>;"

    ''' <summary>
    ''' Kept as fields so a log opened once can be written to across calls; both stay Nothing until
    ''' assigned.
    ''' </summary>
    Private mLogFile As FileStream
    Private mLogWriter As StreamWriter
    ''' <summary>
    ''' Starts False, as Boolean fields do in VB.
    ''' </summary>
    Private mWarn As Boolean

    Friend iActualPageCount As Integer

    'new conversion declarations
    Friend mDocNum, mDocType As String
    Friend mRecNum As String
    Friend mWorkflowID As String
    Friend mWorkflowStatus As String
    Friend mWfStatusDate As String
    ''' <summary>
    ''' All four names are String, because the As clause applies to every name in the list.
    ''' </summary>
    Friend mReturnAdd1, mReturnAdd2, mReturnAdd3, mReturnAdd4 As String
    ''' <summary>
    ''' Decimal keeps fee amounts exact, while the date fields around it are held as String.
    ''' </summary>
    Friend mTotalFees As Decimal
    Friend mRecordDateTime As String
    Friend mDocDate As String
    Friend mGrantor As String
    Friend mGrantee As String
    Friend mPages As Integer
    Friend mReturnDate As String
    Friend mScanDate As String
    Friend mScanPages As Integer
    Friend mVersion As String
    Friend mNotes As String
    Friend mBook As String
    Friend mBookPage As String
    Friend mRelatedBookPage As String
    Friend mImage As String

    ''' <summary>
    ''' InitializeComponent builds and wires the controls, so it must run before the form is shown.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base Dispose run even if disposing the components throws.
        Try
            ' disposing is False when called from the finalizer, so managed components are left
            ' alone in that case; components is Nothing when the designer added nothing to it.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
