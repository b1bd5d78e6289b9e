Imports System.Data.SqlClient
Imports System.Threading
Imports Xunit
Imports JalbeNor.SELVEVIK.JalbeNor

' DAComCon: the jobs that run here. FuncCreateConnection stops at the connection string's
' decryption under Mono, so a test stores the open connection in the caller's slot itself.
Public Class DAComConTests

    <Fact>
    Public Sub LoadAdminInfoAndGetAdminInfo_GiveTheResourceValues()
        Dim dac As New DAComCon
        dac.FnLoadAdminInfo()
        Assert.Equal("os_admin", Thread.GetData(Thread.GetNamedDataSlot("OSAdminId")))
        Assert.Equal("os_admin_password", Thread.GetData(Thread.GetNamedDataSlot("OSAdminPwd")))
        Dim strUser As String = Nothing
        Dim strPwd As String = Nothing
        dac.FnGetAdminInfo(strUser, strPwd)
        Assert.Equal("os_admin", strUser)
        Assert.Equal("os_admin_password", strPwd)
    End Sub

    <Fact>
    Public Sub CommitAndRollbackTransaction_WithoutOpenTransaction_ReturnFalse()
        Dim dac As New DAComCon
        Assert.False(dac.FuncCommitTransaction("no_transaction_id"))
        Assert.False(dac.FuncRollbackTransaction("no_transaction_id"))
    End Sub

    <Theory, MemberData(NameOf(DataAccessTests.Types), MemberType:=GetType(DataAccessTests))>
    Public Sub CloseConnection_ClosesTheStoredConnection_ThenReturnsTrue(ByVal udtType As DataAccess.UdtDataAccessType)
        Dim dac As New DAComCon
        dac.propDBType = CType(udtType, DAComCon.UdtDataAccessType)
        Dim cn As Object = Nothing
        Open(udtType, cn)
        Dim strId As String = "close_" & udtType & "_" & Guid.NewGuid().ToString("N")
        Thread.SetData(Thread.GetNamedDataSlot(strId & "_Con"), cn)
        Assert.True(dac.FuncCloseConnection(strId))
        Assert.Equal(ConnectionState.Closed, cn.State)
        Assert.True(dac.FuncCloseConnection(strId))
    End Sub

End Class
