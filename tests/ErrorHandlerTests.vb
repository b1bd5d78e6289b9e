Imports System.Data.SqlClient
Imports System.Reflection
Imports Xunit
Imports TTErrorHandler = JalbeNor.SELVEVIK.TTErrorHandler

' ADONETErrors where several errors come together. SqlClient builds a SqlException only from the
' server's errors, so these are assembled through its non-public constructors.
Public Class ErrorHandlerTests

    ''' <summary>
    ''' Builds a SqlException holding one SqlError per number, each with state 1, class 16 and the
    ''' message "message " followed by its number. It reaches SqlClient's non-public constructors
    ''' and methods by reflection, so it fails if those members change shape.
    ''' </summary>
    Private Shared Function Errors(ParamArray numbers As Integer()) As SqlException
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim col As Object = Activator.CreateInstance(GetType(SqlErrorCollection), True)
        For Each intNumber As Integer In numbers
            Dim err As Object = Activator.CreateInstance(GetType(SqlError), flags, Nothing,
                New Object() {intNumber, CByte(1), CByte(16), "server", "message " & intNumber, "", 1, Nothing}, Nothing)
            GetType(SqlErrorCollection).GetMethod("Add", flags).Invoke(col, {err})
        Next
        Return CType(GetType(SqlException).GetMethod("CreateException", BindingFlags.NonPublic Or BindingFlags.Static, Nothing,
            {GetType(SqlErrorCollection), GetType(String)}, Nothing).Invoke(Nothing, {col, "11.0"}), SqlException)
    End Function

    <Fact>
    Public Sub ADONETErrors_RulesForSeveralErrors()
        Dim handler As New TTErrorHandler.SQLException
        ' The result depends on the whole set of numbers: 2627 with 3621 gives an empty string,
        ' and 266 alone gives a generic text. 515 then 2627 gives the duplicate text, and 547 then
        ' 50001 gives the reference text followed by the 50001 error's own message. 515 with 9999
        ' gives "Unknown Error".
        Assert.Equal("", handler.ADONETErrors(Errors(2627, 3621), "test"))
        Assert.Equal("Unknown error generated", handler.ADONETErrors(Errors(266), "test"))
        Assert.Equal("Entered Record is already found" & Chr(13), handler.ADONETErrors(Errors(515, 2627), "test"))
        Assert.Equal("Cannot Delete, it has referencemessage 50001", handler.ADONETErrors(Errors(547, 50001), "test"))
        Assert.Equal("Unknown Error", handler.ADONETErrors(Errors(515, 9999), "test"))
    End Sub

End Class
