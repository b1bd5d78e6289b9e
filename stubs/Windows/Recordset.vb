' Stand-in for ADO's Recordset (ADODB is COM and its interop assembly is not served). Open runs the
' query through the OLE DB stand-in's way (System.Data.SqlClient, Provider keyword removed) and
' keeps its rows for OleDbDataAdapter.Fill(DataSet, Recordset, srcTable).
Imports System.Data.SqlClient

Namespace ADODB
    Public Class Recordset
        Friend Table As DataTable

        ''' <summary>Source is the query; ActiveConnection the OLE DB connection string.</summary>
        Public Sub Open(ByVal Source As Object, ByVal ActiveConnection As Object)
            Table = New DataTable
            Using cn As New SqlConnection(OleDbConnection.WithoutProvider(CStr(ActiveConnection)))
                Using da As New SqlDataAdapter(CStr(Source), cn)
                    da.Fill(Table)
                End Using
            End Using
        End Sub
    End Class
End Namespace
