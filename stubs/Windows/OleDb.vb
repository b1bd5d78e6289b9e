' Stand-in for System.Data.OleDb (Mono has no OLE DB), declared in the global namespace so that the
' library's files, which import System.Data.OleDb, bind to it. It acts as the SQLOLEDB provider:
' every call hands on to System.Data.SqlClient, with the Provider keyword removed from the
' connection string. Only the members the library (and a caller reading a returned reader) uses.
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class OleDbConnection
    Friend ReadOnly SqlConnection As New SqlConnection
    Private strConnectionString As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal connectionString As String)
        Me.ConnectionString = connectionString
    End Sub

    Public Property ConnectionString As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal value As String)
            strConnectionString = value
            SqlConnection.ConnectionString = WithoutProvider(value)
        End Set
    End Property

    Friend Shared Function WithoutProvider(ByVal strConnection As String) As String
        Dim csb As New DbConnectionStringBuilder With {.ConnectionString = strConnection}
        csb.Remove("Provider")
        Return csb.ConnectionString
    End Function

    Public ReadOnly Property State As ConnectionState
        Get
            Return SqlConnection.State
        End Get
    End Property

    Public Sub Open()
        SqlConnection.Open()
    End Sub

    Public Sub Close()
        SqlConnection.Close()
    End Sub

    Public Function BeginTransaction() As OleDbTransaction
        Return New OleDbTransaction(SqlConnection.BeginTransaction())
    End Function

    Public Function BeginTransaction(ByVal isolationLevel As IsolationLevel) As OleDbTransaction
        Return New OleDbTransaction(SqlConnection.BeginTransaction(isolationLevel))
    End Function
End Class

Public Class OleDbTransaction
    Friend ReadOnly SqlTransaction As SqlTransaction

    Friend Sub New(ByVal transaction As SqlTransaction)
        SqlTransaction = transaction
    End Sub

    Public Sub Commit()
        SqlTransaction.Commit()
    End Sub

    Public Sub Rollback()
        SqlTransaction.Rollback()
    End Sub
End Class

Public Class OleDbCommand
    Friend ReadOnly SqlCommand As SqlCommand
    Private trnOle As OleDbTransaction

    Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
        SqlCommand = New SqlCommand(cmdText, connection.SqlConnection)
    End Sub

    Public Property CommandType As CommandType
        Get
            Return SqlCommand.CommandType
        End Get
        Set(ByVal value As CommandType)
            SqlCommand.CommandType = value
        End Set
    End Property

    Public Property Transaction As OleDbTransaction
        Get
            Return trnOle
        End Get
        Set(ByVal value As OleDbTransaction)
            trnOle = value
            SqlCommand.Transaction = If(value Is Nothing, Nothing, value.SqlTransaction)
        End Set
    End Property

    ''' <summary>
    ''' Gives SqlClient's collection, whose parameters reach the server by name. The public
    ''' OleDbCommand.Parameters is an OleDbParameterCollection, and OLE DB binds its parameters by
    ''' position and ignores their names.
    ''' </summary>
    Public ReadOnly Property Parameters As SqlParameterCollection
        Get
            Return SqlCommand.Parameters
        End Get
    End Property

    Public Function ExecuteReader() As OleDbDataReader
        Return New OleDbDataReader(SqlCommand.ExecuteReader())
    End Function

    Public Function ExecuteNonQuery() As Integer
        Return SqlCommand.ExecuteNonQuery()
    End Function
End Class

Public Class OleDbDataReader
    Private ReadOnly rdrSql As SqlDataReader

    Friend Sub New(ByVal reader As SqlDataReader)
        rdrSql = reader
    End Sub

    Public Function Read() As Boolean
        Return rdrSql.Read()
    End Function

    Public Sub Close()
        rdrSql.Close()
    End Sub

    Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
        Get
            Return rdrSql(ordinal)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal name As String) As Object
        Get
            Return rdrSql(name)
        End Get
    End Property
End Class

Public Class OleDbDataAdapter
    Friend ReadOnly SqlDataAdapter As New SqlDataAdapter

    Public Sub New()
    End Sub

    Public Sub New(ByVal selectCommand As OleDbCommand)
        SqlDataAdapter.SelectCommand = selectCommand.SqlCommand
    End Sub

    Public Function Fill(ByVal dataSet As DataSet) As Integer
        Return SqlDataAdapter.Fill(dataSet)
    End Function

    ''' <summary>The rows of an opened ADODB.Recordset land in the DataSet's table srcTable.</summary>
    Public Function Fill(ByVal dataSet As DataSet, ByVal adodbRecordSet As Object, ByVal srcTable As String) As Integer
        Dim tblSource As DataTable = CType(adodbRecordSet, ADODB.Recordset).Table
        dataSet.Load(tblSource.CreateDataReader(), LoadOption.OverwriteChanges, srcTable)
        Return tblSource.Rows.Count
    End Function

    Public Function Update(ByVal dataTable As DataTable) As Integer
        Return SqlDataAdapter.Update(dataTable)
    End Function
End Class

Public Class OleDbCommandBuilder
    Private ReadOnly cbSql As SqlCommandBuilder

    Public Sub New(ByVal adapter As OleDbDataAdapter)
        cbSql = New SqlCommandBuilder(adapter.SqlDataAdapter)
    End Sub

    Public Shared Sub DeriveParameters(ByVal command As OleDbCommand)
        SqlCommandBuilder.DeriveParameters(command.SqlCommand)
    End Sub
End Class
