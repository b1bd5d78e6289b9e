Imports System.Data.SqlClient
Imports JalbeNor.SELVEVIK.JalbeNor
Imports Xunit

' Test helper: connections to the SQL Server stand-in that stubs/start.sh starts.
Public Module Db
    Public ReadOnly Property ConnString As String
        Get
            Return "Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433") &
                ";Initial Catalog=jalbenor;User ID=jalbenor;Password=jalbenor;Encrypt=false;Pooling=false"
        End Get
    End Property

    ''' <summary>A DataAccess for propDBType and an open connection for it (OLE: the SQLOLEDB provider).</summary>
    Public Function Open(ByVal udtType As DataAccess.UdtDataAccessType, ByRef cnObj As Object) As DataAccess
        Dim da As New DataAccess
        da.propDBType = udtType
        If udtType = DataAccess.UdtDataAccessType.SQL Then
            cnObj = New SqlConnection
            Assert.True(da.FuncOpenConnection(ConnString, cnObj))
        Else
            cnObj = New OleDbConnection
            Assert.True(da.FuncOpenConnection("Provider=SQLOLEDB;" & ConnString, cnObj))
        End If
        Return da
    End Function

    ''' <summary>A Collection of the items, in order.</summary>
    Public Function Values(ParamArray items As Object()) As Collection
        Dim col As New Collection
        For Each item As Object In items
            col.Add(item)
        Next
        Return col
    End Function

    ''' <summary>A data reader over strSql on the connection, of the connection's kind.</summary>
    Public Function Reader(ByVal strSql As String, ByVal cnObj As Object) As Object
        If TypeOf cnObj Is SqlConnection Then Return New SqlCommand(strSql, CType(cnObj, SqlConnection)).ExecuteReader()
        Return New OleDbCommand(strSql, CType(cnObj, OleDbConnection)).ExecuteReader()
    End Function

    ''' <summary>Runs MariaDB SQL on a connection of its own.</summary>
    Public Sub Exec(ByVal strSql As String)
        Using cn As New SqlConnection(ConnString)
            cn.Open()
            Using cmd As New SqlCommand(strSql, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>A new table t_name (Id INT key, Name VARCHAR, Amount DECIMAL) with two rows.</summary>
    Public Function NewTable(ByVal strName As String) As String
        Dim strTable As String = "t_" & strName
        Exec("DROP TABLE IF EXISTS " & strTable & "; CREATE TABLE " & strTable &
             " (Id INT PRIMARY KEY, Name VARCHAR(50) NOT NULL, Amount DECIMAL(10,2) NULL);" &
             " INSERT INTO " & strTable & " VALUES (1, 'alpha', 1.50), (2, 'beta', NULL);")
        Return strTable
    End Function
End Module
