' Stand-in for the OLE DB provider (System.Data.OleDb), which Mono does not implement. Compiled into
' the program when not on Windows, it hands each call on to System.Data.Odbc: the SQLOLEDB string
' becomes the "SQL Server" ODBC driver string for the same server and database with integrated
' security, and '?' parameters pass unchanged. Dialect work for the MariaDB stand-in only:
' "SELECT Top N ..." becomes "SELECT ... LIMIT N", and the information_schema.tables look-up stays
' inside the connection's database, as on SQL Server.
Imports System.Data.Odbc
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Each class wraps one ODBC object and forwards its calls to it. Setting ConnectionString
    ''' rebuilds the ODBC string from Data Source and Initial Catalog alone, so any user name or
    ''' password given is dropped, where the OLE DB provider would use them. OleDbDataAdapter has no
    ''' members here.
    ''' </summary>
    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly mOdbc As New OdbcConnection
        Private mConnectionString As String

        Public Property ConnectionString As String
            Get
                Return mConnectionString
            End Get
            Set(ByVal value As String)
                mConnectionString = value
                Dim parts As New Common.DbConnectionStringBuilder With {.ConnectionString = value}
                mOdbc.ConnectionString = "Driver={SQL Server};Server=" & parts("Data Source") & ";Database=" & parts("Initial Catalog") & ";Trusted_Connection=Yes;"
            End Set
        End Property

        Public Sub Open()
            mOdbc.Open()
        End Sub

        Public Sub Close()
            mOdbc.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mOdbc.Dispose()
        End Sub

    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly mCommand As New OdbcCommand
        Private mConnection As OleDbConnection
        Private mCommandText As String

        Public ReadOnly Property Parameters As New OleDbParameterCollection(mCommand)

        Public Property Connection As OleDbConnection
            Get
                Return mConnection
            End Get
            Set(ByVal value As OleDbConnection)
                mConnection = value
                ' Setting Connection to Nothing throws here, whereas the System.Data.OleDb command
                ' accepts Nothing.
                mCommand.Connection = value.mOdbc
            End Set
        End Property

        Public Property CommandText As String
            Get
                Return mCommandText
            End Get
            Set(ByVal value As String)
                mCommandText = value
                Dim top As Match = Regex.Match(value, "^\s*SELECT\s+Top\s+(\d+)\s+(.*?);?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If top.Success Then value = "SELECT " & top.Groups(2).Value & " LIMIT " & top.Groups(1).Value
                mCommand.CommandText = Regex.Replace(value, "information_schema\.tables\s+WHERE", "information_schema.tables WHERE table_schema = DATABASE() AND", RegexOptions.IgnoreCase)
            End Set
        End Property

        Public Function ExecuteScalar() As Object
            Return mCommand.ExecuteScalar()
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return mCommand.ExecuteNonQuery()
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(mCommand.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mCommand.Dispose()
        End Sub

    End Class

    Public Class OleDbParameterCollection

        Private ReadOnly mCommand As OdbcCommand

        Friend Sub New(ByVal command As OdbcCommand)
            mCommand = command
        End Sub

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            mCommand.Parameters.AddWithValue(parameterName, value)
        End Sub

        Public Sub Clear()
            mCommand.Parameters.Clear()
        End Sub

    End Class

    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly mReader As OdbcDataReader

        Friend Sub New(ByVal reader As OdbcDataReader)
            mReader = reader
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return mReader(name)
            End Get
        End Property

        Public Function Read() As Boolean
            Return mReader.Read()
        End Function

        Public Sub Close()
            mReader.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mReader.Dispose()
        End Sub

    End Class

    Public Class OleDbDataAdapter
    End Class

End Namespace
