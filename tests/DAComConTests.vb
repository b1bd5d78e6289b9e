Imports System.Data.SqlClient
Imports System.Threading
Imports Xunit
Imports JalbeNor.SELVEVIK.JalbeNor

' DAComCon: the jobs that run here. FuncCreateConnection stops at the connection string's
' decryption under Mono, so a test stores the open connection in the caller's slot itself.
Public Class DAComConTests

    ''' <summary>
    ''' FnLoadAdminInfo leaves the admin ID and password in the current thread's named data slots
    ''' OSAdminId and OSAdminPwd. FnGetAdminInfo hands the same pair back through its ByRef
    ''' arguments, so these calls must stay on one thread.
    ''' </summary>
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

    ''' <summary>
    ''' With an ID that has no open transaction, both calls answer False instead of throwing.
    ''' </summary>
    <Fact>
    Public Sub CommitAndRollbackTransaction_WithoutOpenTransaction_ReturnFalse()
        Dim dac As New DAComCon
        Assert.False(dac.FuncCommitTransaction("no_transaction_id"))
        Assert.False(dac.FuncRollbackTransaction("no_transaction_id"))
    End Sub

    ''' <summary>
    ''' The connection is read from its slot before closing so that its state can be checked
    ''' afterwards. A second close of the already closed connection still returns True.
    ''' </summary>
    <Theory, MemberData(NameOf(DataAccessTests.Types), MemberType:=GetType(DataAccessTests))>
    Public Sub CloseConnection_ClosesTheStoredConnection_ThenReturnsTrue(ByVal udtType As DataAccess.UdtDataAccessType)
        Dim strId As String = Nothing
        Dim dac As DAComCon = WithConnection(udtType, strId)
        Dim cn As Object = Thread.GetData(Thread.GetNamedDataSlot(strId & "_Con"))
        Assert.True(dac.FuncCloseConnection(strId))
        Assert.Equal(ConnectionState.Closed, cn.State)
        Assert.True(dac.FuncCloseConnection(strId))
    End Sub

    ''' <summary>A DAComCon of udtType whose new caller ID strId holds an open connection.</summary>
    Private Shared Function WithConnection(ByVal udtType As DataAccess.UdtDataAccessType, ByRef strId As String) As DAComCon
        Dim dac As New DAComCon
        ' The two UdtDataAccessType enums are converted by numeric value, so this relies on SQL
        ' and OLE having the same numbers in DataAccess and DAComCon.
        dac.propDBType = CType(udtType, DAComCon.UdtDataAccessType)
        Dim cn As Object = Nothing
        Open(udtType, cn)
        ' A new GUID in each ID keeps every test's slot name apart. The format "N" writes it as 32
        ' hex digits without hyphens.
        strId = "dac_" & udtType & "_" & Guid.NewGuid().ToString("N")
        ' A thread data slot holds one value per thread, so the DAComCon calls that look up strId
        ' must run on this same thread.
        Thread.SetData(Thread.GetNamedDataSlot(strId & "_Con"), cn)
        Return dac
    End Function

    <Fact>
    Public Sub ExecuteSPAndSPRtnDS_WithoutTransaction_BindByName()
        Dim strId As String = Nothing
        Dim dac As DAComCon = WithConnection(DataAccess.UdtDataAccessType.SQL, strId)
        Dim strTable As String = StoredProcedureTests.NewProcedures("dacname")
        ' The names come in another order than the procedure declares (pId, pName, pAmount), with
        ' each value beside its name, so one inserted row shows binding by name. Bound by
        ' position, "gamma" would have gone to pId.
        Assert.Equal(1, dac.FuncExecuteSP(strId, "p_dacname_add", Values("@pName", "@pId", "@pAmount"), Values("gamma", 3, 1D), DAComCon.UdtCnnType.Insertion))
        dac.FuncSPRtnDS(strId, "p_dacname_add", Values("@pAmount", "@pName", "@pId"), Values(2D, "delta", 4))
        Dim dt As DataTable = dac.FuncQryRtnDS(strId, "SELECT Name FROM " & strTable & " WHERE Id > 2 ORDER BY Id").Tables(0)
        ' The rows above Id 2 are the two just added, 3 gamma and 4 delta.
        Assert.Equal({"gamma", "delta"}, dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Name"))).ToArray())
    End Sub

    <Fact>
    Public Sub OLE_ExecuteSPReturnsTheRowCount_SPRtnDSRunsInTheTransaction()
        Dim strId As String = Nothing
        Dim dac As DAComCon = WithConnection(DataAccess.UdtDataAccessType.OLE, strId)
        Dim strTable As String = StoredProcedureTests.NewProcedures("dacole")
        Dim colNames As Collection = Values("@pId", "@pName", "@pAmount")
        Assert.Equal(1, dac.FuncParamExecuteSP(strId, "p_dacole_add", colNames, Values(3, "c", 1D), DAComCon.UdtCnnType.Insertion))
        Assert.Equal(1, dac.FuncExecuteSP(strId, "p_dacole_add", colNames, Values(4, "d", 1D), DAComCon.UdtCnnType.Insertion))
        Assert.True(dac.FuncBeginTransaction(strId, DAComCon.UdtTransactionLevel.WithChanges))
        Assert.Equal(1, dac.FuncParamExecuteSP(strId, "p_dacole_add", colNames, Values(5, "e", 1D), DAComCon.UdtCnnType.Insertion))
        Assert.Equal(1, dac.FuncExecuteSP(strId, "p_dacole_add", colNames, Values(6, "f", 1D), DAComCon.UdtCnnType.Insertion))
        ' p_dacole_get with MinId 3 gives Ids 3 to 6, four rows. It finds all four only because
        ' FuncSPRtnDS runs inside the open transaction and so sees the uncommitted 5 and 6.
        Assert.Equal(4, dac.FuncSPRtnDS(strId, "p_dacole_get", Values(3)).Tables(0).Rows.Count)
        Assert.True(dac.FuncRollbackTransaction(strId))
        ' After the rollback the table holds Ids 1 to 4: the two seeded rows and the two inserted
        ' before the transaction began.
        Assert.Equal(4, dac.FuncQryRtnDS(strId, "SELECT * FROM " & strTable).Tables(0).Rows.Count)
    End Sub

End Class
