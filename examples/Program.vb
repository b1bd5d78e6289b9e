Imports System.Data.SqlClient
Imports JalbeNor.SELVEVIK.JalbeNor

' Opens a connection through DataAccess to the SQL Server stand-in (stubs/start.sh), makes a table,
' adds rows, reads them back with FuncReturnDataTbl and prints them.
Module Program
    Sub Main()
        Dim da As New DataAccess
        da.propDBType = DataAccess.UdtDataAccessType.SQL
        ' cn is declared as Object and handed to every call on da in turn, so it is cast back to
        ' SqlConnection only at the end to close it, after the last query.
        Dim cn As Object = New SqlConnection
        da.FuncOpenConnection("Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433") &
                              ";Initial Catalog=jalbenor;User ID=jalbenor;Password=jalbenor;Encrypt=false", cn)
        ' Dropping the table first lets the example run again: the inserts use fixed Id values
        ' under a primary key and would otherwise collide.
        da.FuncAffectedRowCnt("DROP TABLE IF EXISTS example_city", cn)
        da.FuncAffectedRowCnt("CREATE TABLE example_city (Id INT PRIMARY KEY, Name VARCHAR(40), Population INT)", cn)
        Dim intAdded As Integer = da.FuncAffectedRowCnt("INSERT INTO example_city VALUES (1, 'Oslo', 709000), (2, 'Bergen', 291000), (3, 'Tromso', 78000)", cn)
        Console.WriteLine("Added " & intAdded & " rows")
        ' ORDER BY Id fixes the printed order as 1, 2, 3.
        For Each row As DataRow In da.FuncReturnDataTbl("SELECT Id, Name, Population FROM example_city ORDER BY Id", cn).Rows
            Console.WriteLine(row("Id") & "  " & row("Name") & "  " & row("Population"))
        Next
        CType(cn, SqlConnection).Close()
    End Sub
End Module
