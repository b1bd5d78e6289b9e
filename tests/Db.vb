Imports System.Data.SqlClient
Imports JalbeNor.SELVEVIK.JalbeNor

' Test helper: connections to the SQL Server stand-in that stubs/start.sh starts.
Public Module Db
    Public ReadOnly Property ConnString As String
        Get
            Return "Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433") &
                ";Initial Catalog=jalbenor;User ID=jalbenor;Password=jalbenor;Encrypt=false;Pooling=false"
        End Get
    End Property

    ''' <summary>A DataAccess for propDBType and an open connection for it.</summary>
    Public Function Open(ByVal udtType As DataAccess.UdtDataAccessType, ByRef cnObj As Object) As DataAccess
        Dim da As New DataAccess
        da.propDBType = udtType
        cnObj = New SqlConnection
        da.FuncOpenConnection(ConnString, cnObj)
        Return da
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
