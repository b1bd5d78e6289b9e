Imports System.Data.SqlClient
Imports System.IO
Imports Xunit
Imports JalbeNor.SELVEVIK.JalbeNor
Imports TTErrorHandler = JalbeNor.SELVEVIK.TTErrorHandler

' DataAccess with propDBType SQL and OLE (the OLE DB stand-in) against the SQL Server stand-in.
Public Class DataAccessTests

    ''' <summary>
    ''' Open is evaluated before the arguments, so cn is already open when it is passed. The fresh
    ''' connection means the count sees only committed rows, outside any test's transaction.
    ''' </summary>
    Private Shared Function Count(ByVal strTable As String) As Integer
        Dim cn As Object = Nothing
        Return Open(DataAccess.UdtDataAccessType.SQL, cn).FuncGetRecordCount("SELECT * FROM " & strTable, cn)
    End Function

    ''' <summary>
    ''' Each theory that names this runs twice, once for SQL and once for OLE. The other test
    ''' classes use it too, through MemberType.
    ''' </summary>
    Public Shared ReadOnly Property Types As TheoryData(Of DataAccess.UdtDataAccessType)
        Get
            Return New TheoryData(Of DataAccess.UdtDataAccessType) From {DataAccess.UdtDataAccessType.SQL, DataAccess.UdtDataAccessType.OLE}
        End Get
    End Property

    <Theory, MemberData(NameOf(Types))>
    Public Sub OpenConnection_ReturnDatasetDataTblDataColl_AlsoInTransaction(ByVal udtType As DataAccess.UdtDataAccessType)
        Dim cn As Object = Nothing
        Dim da As DataAccess = Open(udtType, cn)
        Assert.Equal(ConnectionState.Open, cn.State)
        ' udtType enters the table name as its number, so the SQL and OLE runs each work on a
        ' table of their own.
        Dim strTable As String = NewTable("read" & udtType)
        Dim strQry As String = "SELECT Id, Name, Amount FROM " & strTable & " ORDER BY Id"
        Dim ds As DataSet = da.FuncReturnDataset(strQry, cn)
        Assert.Equal(2, ds.Tables(0).Rows.Count)
        ' NewTable seeds (1, alpha, 1.50) and (2, beta, NULL). The NULL Amount comes back as
        ' DBNull.Value.
        Assert.Equal(1.5D, CDec(ds.Tables(0).Rows(0)("Amount")))
        Assert.Equal(DBNull.Value, ds.Tables(0).Rows(1)("Amount"))
        Assert.Equal("beta", da.FuncReturnDataTbl(strQry, cn).Rows(1)("Name"))
        Dim coll As Collection() = da.FuncReturnDataColl(strQry, cn)
        Assert.Equal(2, coll.Length)
        Assert.Equal("alpha", coll(0)("Name"))
        ' The array of rows is zero-based but each row's Collection is one-based, so coll(1)(1) is
        ' the first field (Id) of the second row, which is 2.
        Assert.Equal(2, coll(1)(1))

        Dim tr As Object = da.FuncBeginTrans(cn)
        Assert.Equal(1, da.FuncAffectedRowCnt("INSERT INTO " & strTable & " VALUES (3, 'gamma', 3)", cn, tr))
        ' Reads on the same transaction see the uncommitted row 3, giving three rows.
        Assert.Equal(3, da.FuncReturnDataset(strQry, cn, tr).Tables(0).Rows.Count)
        Assert.Equal("gamma", da.FuncReturnDataTbl(strQry, cn, tr).Rows(2)("Name"))
        Assert.Equal(3, da.FuncReturnDataColl(strQry, cn, tr)(2)("Id"))
        da.FuncRollBackTrans(tr)
        ' Count uses another connection, so after the rollback it finds only the two seeded rows.
        Assert.Equal(2, Count(strTable))
    End Sub

    <Theory, MemberData(NameOf(Types))>
    Public Sub ReturnXMLFile_WritesTheRows(ByVal udtType As DataAccess.UdtDataAccessType)
        Dim cn As Object = Nothing
        Dim da As DataAccess = Open(udtType, cn)
        Dim strFile As String = Path.GetTempFileName()
        ' The rows written to the temporary file are read back through FuncFillDataset, and the
        ' second row is beta.
        Assert.True(da.FuncReturnXMLFile("SELECT Id, Name FROM " & NewTable("xml" & udtType) & " ORDER BY Id", cn, strFile))
        Dim ds As DataSet = da.FuncFillDataset(strFile)
        Assert.Equal(2, ds.Tables(0).Rows.Count)
        Assert.Equal("beta", ds.Tables(0).Rows(1)("Name"))
    End Sub

    <Theory, MemberData(NameOf(Types))>
    Public Sub GetRecordCountAndRecordExists_EveryOverload(ByVal udtType As DataAccess.UdtDataAccessType)
        Dim cn As Object = Nothing
        Dim da As DataAccess = Open(udtType, cn)
        Dim strTable As String = NewTable("count" & udtType)
        Dim strAll As String = "SELECT * FROM " & strTable
        Dim strNone As String = strAll & " WHERE Id = 0"
        ' The UPDATE touches both seeded rows, so the affected count is 2.
        Assert.Equal(2, da.FuncAffectedRowCnt("UPDATE " & strTable & " SET Amount = 2", cn))

        Dim ds As DataSet = da.FuncReturnDataset(strAll, cn)
        ' The table is renamed because this overload looks up the table in the DataSet by the name
        ' it is given.
        ds.Tables(0).TableName = "Items"
        Assert.Equal(2, da.FuncGetRecordCount(ds, "Items"))
        ' The DataSet overload counts the rows and leaves the caller's ByRef variable as Nothing.
        ' The reader overload does the same below.
        Assert.Null(ds)
        Assert.Equal(2, da.FuncGetRecordCount(da.FuncReturnDataset(strAll, cn), cn))
        Assert.Equal(2, da.FuncGetRecordCount(da.FuncReturnDataTbl(strAll, cn)))
        Dim rdr As Object = Reader(strAll, cn)
        Assert.Equal(2, da.FuncGetRecordCount(rdr, cn))
        Assert.Null(rdr)
        Assert.Equal(2, da.FuncGetRecordCount(strAll, cn))
        ' No seeded row has Id 0, so strNone matches nothing.
        Assert.Equal(0, da.FuncGetRecordCount(strNone, cn))

        ds = da.FuncReturnDataset(strNone, cn)
        ds.Tables(0).TableName = "Items"
        Assert.False(da.FuncRecordExists(ds, "Items"))
        Assert.True(da.FuncRecordExists(da.FuncReturnDataset(strAll, cn), cn))
        Assert.False(da.FuncRecordExists(da.FuncReturnDataset(strNone, cn), cn))
        Assert.True(da.FuncRecordExists(da.FuncReturnDataTbl(strAll, cn)))
        rdr = Reader(strNone, cn)
        Assert.False(da.FuncRecordExists(rdr, cn))
        rdr = Reader(strAll, cn)
        Assert.True(da.FuncRecordExists(rdr, cn))
        Assert.True(da.FuncRecordExists(strAll, cn))
        Assert.False(da.FuncRecordExists(strNone, cn))

        Dim tr As Object = da.FuncBeginTrans(cn)
        ' The DELETE stays uncommitted, and reads that are given the same transaction see the
        ' emptied table.
        da.FuncAffectedRowCnt("DELETE FROM " & strTable, cn, tr)
        Assert.Equal(0, da.FuncGetRecordCount(strAll, cn, tr))
        Assert.False(da.FuncRecordExists(strAll, cn, tr))
        ' A failing query reaches the caller as the database's own error.
        Dim strMissing As String = "SELECT * FROM t_no_such_table"
        Assert.Throws(Of SqlException)(Function() da.FuncGetRecordCount(strMissing, cn, tr))
        Assert.Throws(Of SqlException)(Function() da.FuncRecordExists(strMissing, cn, tr))
        da.FuncRollBackTrans(tr)
        ' The rollback brings the two seeded rows back.
        Assert.Equal(2, da.FuncGetRecordCount(strAll, cn))
        Assert.Throws(Of SqlException)(Function() da.FuncGetRecordCount(strMissing, cn))
        Assert.Throws(Of SqlException)(Function() da.FuncRecordExists(strMissing, cn))
    End Sub

    <Theory, MemberData(NameOf(Types))>
    Public Sub Transactions_CommitKeeps_RollbackUndoes_SavepointKeepsEarlierWork(ByVal udtType As DataAccess.UdtDataAccessType)
        Dim cn As Object = Nothing
        Dim da As DataAccess = Open(udtType, cn)
        Dim strTable As String = NewTable("trans" & udtType)
        Dim tr As Object = da.FuncBeginTrans(cn)
        da.FuncAffectedRowCnt("INSERT INTO " & strTable & " VALUES (3, 'c', NULL)", cn, tr)
        ' FuncCommitTrans leaves tr as Nothing. Count's own connection then sees the committed
        ' rows 1, 2 and 3.
        da.FuncCommitTrans(tr)
        Assert.Null(tr)
        Assert.Equal(3, Count(strTable))

        tr = da.FuncBeginTrans(cn, IsolationLevel.ReadCommitted)
        da.FuncAffectedRowCnt("INSERT INTO " & strTable & " VALUES (4, 'd', NULL)", cn, tr)
        ' The rolled-back Id 4 never reaches the table, which stays at three rows.
        da.FuncRollBackTrans(tr)
        Assert.Equal(3, Count(strTable))

        ' With a savepoint name SQL keeps the work before it; OLE ignores the name and rolls back all.
        tr = da.FuncBeginTrans(cn)
        da.FuncAffectedRowCnt("INSERT INTO " & strTable & " VALUES (5, 'e', NULL)", cn, tr)
        If udtType = DataAccess.UdtDataAccessType.SQL Then CType(tr, SqlTransaction).Save("before_f")
        da.FuncAffectedRowCnt("INSERT INTO " & strTable & " VALUES (6, 'f', NULL)", cn, tr)
        ' trSaved keeps a second reference, so the SQL run can still commit the transaction after
        ' FuncRollBackTrans has taken tr ByRef.
        Dim trSaved As Object = tr
        da.FuncRollBackTrans(tr, "before_f")
        If udtType = DataAccess.UdtDataAccessType.SQL Then da.FuncCommitTrans(trSaved)
        ' SQL keeps Ids 1, 2, 3 and 5, which is four rows. OLE loses 5 along with 6 and stays at
        ' three.
        Assert.Equal(If(udtType = DataAccess.UdtDataAccessType.SQL, 4, 3), Count(strTable))
        Assert.False(da.FuncRecordExists("SELECT * FROM " & strTable & " WHERE Id = 6", cn))
    End Sub

    <Theory, MemberData(NameOf(Types))>
    Public Sub BeginTrans_IsolationLevel_ReadUncommittedSeesOtherWork(ByVal udtType As DataAccess.UdtDataAccessType)
        Dim cnWriter As Object = Nothing
        Dim cnReader As Object = Nothing
        Dim daWriter As DataAccess = Open(udtType, cnWriter)
        Dim daReader As DataAccess = Open(udtType, cnReader)
        Dim strTable As String = NewTable("iso" & udtType)
        Dim trWriter As Object = daWriter.FuncBeginTrans(cnWriter)
        ' The writer's insert of Id 3 stays uncommitted until the rollback at the end.
        daWriter.FuncAffectedRowCnt("INSERT INTO " & strTable & " VALUES (3, 'c', NULL)", cnWriter, trWriter)
        Dim trReader As Object = daReader.FuncBeginTrans(cnReader, IsolationLevel.ReadCommitted)
        ' At ReadCommitted the reader counts only the two committed rows.
        Assert.Equal(2, daReader.FuncGetRecordCount("SELECT * FROM " & strTable, cnReader, trReader))
        daReader.FuncCommitTrans(trReader)
        trReader = daReader.FuncBeginTrans(cnReader, IsolationLevel.ReadUncommitted)
        ' At ReadUncommitted the reader also counts the writer's pending row, giving three.
        Assert.Equal(3, daReader.FuncGetRecordCount("SELECT * FROM " & strTable, cnReader, trReader))
        daReader.FuncCommitTrans(trReader)
        ' Rolling back the writer means that row 3 is never committed.
        daWriter.FuncRollBackTrans(trWriter)
    End Sub

    <Fact>
    Public Sub SQLComponent_BeginTrans_UdtIsolationLevelMembers()
        Dim cn As Object = Nothing
        Open(DataAccess.UdtDataAccessType.SQL, cn)
        Dim comp As New SQLComponent
        ' The members map to ADO.NET levels: NeverBothersaboutthechange to ReadUncommitted, and
        ' ReadsCommittedDataOnly to ReadCommitted.
        Dim tr As SqlTransaction = comp.FuncBeginTrans(cn, SQLComponent.UdtIsolationLevel.NeverBothersaboutthechange)
        Assert.Equal(IsolationLevel.ReadUncommitted, tr.IsolationLevel)
        comp.FuncRollBackTrans(tr)
        tr = comp.FuncBeginTrans(cn, SQLComponent.UdtIsolationLevel.ReadsCommittedDataOnly)
        Assert.Equal(IsolationLevel.ReadCommitted, tr.IsolationLevel)
        comp.FuncCommitTrans(tr)
    End Sub

    <Fact>
    Public Sub SqlException_ADONETErrors_DuplicateKeyMissingTableRaisedError()
        Dim cn As Object = Nothing
        Dim da As DataAccess = Open(DataAccess.UdtDataAccessType.SQL, cn)
        Dim strTable As String = NewTable("errors")
        Dim handler As New TTErrorHandler.SQLException
        ' Inserting Id 1 again breaks the primary key. ADONETErrors turns that into its
        ' duplicate-record text, which ends in a carriage return, Chr(13).
        Dim ex As SqlException = Assert.Throws(Of SqlException)(Function() da.FuncAffectedRowCnt("INSERT INTO " & strTable & " VALUES (1, 'again', NULL)", cn))
        Assert.Equal("Entered Record is already found" & Chr(13), handler.ADONETErrors(ex, "test"))
        ex = Assert.Throws(Of SqlException)(Function() da.FuncReturnDataset("SELECT * FROM t_no_such_table", cn))
        Assert.Equal("Invalid Table Name" & Chr(13), handler.ADONETErrors(ex, "test"))
        ' The server raises error number 50001 with its own text. ADONETErrors returns that text
        ' as it is, without the trailing Chr(13).
        ex = Assert.Throws(Of SqlException)(Function() da.FuncAffectedRowCnt("SIGNAL SQLSTATE '45000' SET MYSQL_ERRNO = 50001, MESSAGE_TEXT = 'Custom failure'", cn))
        Assert.Equal("Custom failure", handler.ADONETErrors(ex, "test"))
    End Sub

End Class
