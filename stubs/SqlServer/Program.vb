' SQL Server stand-in (not SQL Server): listens on 127.0.0.1 and answers the TDS protocol that
' System.Data.SqlClient speaks, handing every statement to MariaDB through MySqlConnector, which
' does the real work. Statements run as MariaDB SQL; only the forms SqlClient itself writes are
' translated (transaction requests, procedure calls, parameter lookups, FMTONLY, brackets).
' Settings (environment): SQLSERVER_PORT (1433), MARIADB_HOST (127.0.0.1), MARIADB_PORT (3306).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main()
        Dim intPort As Integer = CInt(If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433"))
        Dim listener As New TcpListener(IPAddress.Loopback, intPort)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & intPort)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim thrSession As New Thread(Sub() Call New TdsSession(client).Run())
            thrSession.IsBackground = True
            thrSession.Start()
        Loop
    End Sub
End Module
