Imports System.Data.SqlClient
Imports System.IO
Imports Xunit
Imports JalbeNor.SELVEVIK.JalbeNor

' Stored procedures through DataAccess (propDBType SQL and OLE) and SQLComponent, against the stand-in.
Public Class StoredProcedureTests

    ''' <summary>A new table with procedures p_name_add (Id, Name, Amount), p_name_get (MinId) and p_name_all.</summary>
    Friend Shared Function NewProcedures(ByVal strName As String) As String
        ' Each name gets its own table, and the procedure bodies name that table, so the
        ' procedures of one name act on that table alone.
        Dim strTable As String = NewTable(strName)
        ' Dropping the procedures first lets a later run reuse the same name.
        Exec("DROP PROCEDURE IF EXISTS p_" & strName & "_add; DROP PROCEDURE IF EXISTS p_" & strName & "_get; DROP PROCEDURE IF EXISTS p_" & strName & "_all;" &
             " CREATE PROCEDURE p_" & strName & "_add(IN pId INT, IN pName VARCHAR(50), IN pAmount DECIMAL(10,2)) INSERT INTO " & strTable & " VALUES (pId, pName, pAmount);" &
             " CREATE PROCEDURE p_" & strName & "_get(IN pMinId INT) SELECT Id, Name FROM " & strTable & " WHERE Id >= pMinId ORDER BY Id;" &
             " CREATE PROCEDURE p_" & strName & "_all() SELECT Id, Name FROM " & strTable & " ORDER BY Id;")
        Return strTable
    End Function

    <Theory, MemberData(NameOf(DataAccessTests.Types), MemberType:=GetType(DataAccessTests))>
    Public Sub GetParameters_ExecuteSP_SPRtnDS_WithValuesInDeclaredOrder(ByVal udtType As DataAccess.UdtDataAccessType)
        Dim cn As Object = Nothing
        Dim da As DataAccess = Open(udtType, cn)
        Dim strTable As String = NewProcedures("sp" & udtType)
        Dim colNames As Collection = da.FuncGetParameters(cn, "p_sp" & udtType & "_add")
        ' The derived list starts with @RETURN_VALUE and then follows the declared order, which
        ' the positional value lists below keep.
        Assert.Equal({"@RETURN_VALUE", "@pId", "@pName", "@pAmount"}, colNames.Cast(Of String)().ToArray())

        ' The values come in declared order (pId 3, pName gamma, pAmount 3.25) with no names, so
        ' they bind by position.
        Assert.Equal(1, da.FuncExecuteSP(cn, "p_sp" & udtType & "_add", Values(3, "gamma", 3.25D), DataAccess.UdtCnnType.Insertion))
        ' With MinId 2 the reader yields beta (Id 2) and then gamma (Id 3).
        Dim rdr As Object = da.FuncExecuteSP(cn, "p_sp" & udtType & "_get", Values(2), DataAccess.UdtCnnType.Seletion)
        Assert.True(rdr.Read())
        Assert.Equal("beta", rdr("Name"))
        Assert.True(rdr.Read())
        ' The reader must be closed before the next command. The connection string does not enable
        ' multiple active result sets, so SqlClient allows only one open reader per connection.
        rdr.Close()
        ' DECIMAL(10,2) holds 3.25 exactly.
        Assert.Equal(3.25D, CDec(da.FuncReturnDataTbl("SELECT Amount FROM " & strTable & " WHERE Id = 3", cn).Rows(0)(0)))
        rdr = da.FuncExecuteSP(cn, "p_sp" & udtType & "_all", DataAccess.UdtCnnType.Seletion)
        ' The parameterless procedure returns the two seeded rows plus gamma, three rows in all.
        Assert.Equal(3, da.FuncGetRecordCount(CObj(rdr), cn))

        Assert.Equal("gamma", da.FuncSPRtnDS(cn, "p_sp" & udtType & "_get", Values(3)).Tables(0).Rows(0)("Name"))
        Assert.Equal(3, da.FuncSPRtnDS(cn, "p_sp" & udtType & "_all").Tables(0).Rows.Count)
    End Sub

    <Theory, MemberData(NameOf(DataAccessTests.Types), MemberType:=GetType(DataAccessTests))>
    Public Sub ExecuteSP_SPRtnDS_InTransaction_RolledBackInsertIsGone(ByVal udtType As DataAccess.UdtDataAccessType)
        Dim cn As Object = Nothing
        Dim da As DataAccess = Open(udtType, cn)
        Dim strTable As String = NewProcedures("sptr" & udtType)
        Dim tr As Object = da.FuncBeginTrans(cn)
        ' DBNull.Value is passed for pAmount and stored as NULL.
        Assert.Equal(1, da.FuncExecuteSP(cn, "p_sptr" & udtType & "_add", Values(3, "gamma", DBNull.Value), DataAccess.UdtCnnType.Insertion, tr))
        Dim rdr As Object = da.FuncExecuteSP(cn, "p_sptr" & udtType & "_get", Values(3), DataAccess.UdtCnnType.Seletion, tr)
        Assert.True(rdr.Read())
        rdr.Close()
        rdr = da.FuncExecuteSP(cn, "p_sptr" & udtType & "_all", DataAccess.UdtCnnType.Seletion, tr)
        ' Inside the transaction the reader sees the uncommitted row, three rows in all.
        Assert.Equal(3, da.FuncGetRecordCount(CObj(rdr), cn))
        Assert.Equal(1, da.FuncSPRtnDS(cn, "p_sptr" & udtType & "_get", Values(3), tr).Tables(0).Rows.Count)
        Assert.Equal(3, da.FuncSPRtnDS(cn, "p_sptr" & udtType & "_all", tr).Tables(0).Rows.Count)
        da.FuncRollBackTrans(tr)
        ' After the rollback only the two seeded rows remain.
        Assert.Equal(2, da.FuncSPRtnDS(cn, "p_sptr" & udtType & "_all").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub SQLComponent_ExecuteSPAndSPRtnDS_NamesAndValuesInAnyOrder()
        Dim cn As Object = Nothing
        Open(DataAccess.UdtDataAccessType.SQL, cn)
        Dim comp As New SQLComponent
        NewProcedures("spname")
        ' The names come in the order pName, pId, pAmount, each with its matching value, so
        ' binding by name is what makes the insert correct.
        Assert.Equal(1, comp.FuncExecuteSP(cn, "p_spname_add", Values("@pName", "@pId", "@pAmount"), Values("gamma", 3, 1D), SQLComponent.UdtCnnType.Insertion))
        Dim tr As SqlTransaction = comp.FuncBeginTrans(cn)
        ' A bracketed, schema-qualified procedure name reaches the same procedure, here with a
        ' third ordering of the names.
        Assert.Equal(1, comp.FuncExecuteSP(cn, "[dbo].[p_spname_add]", Values("@pAmount", "@pId", "@pName"), Values(2D, 4, "delta"), SQLComponent.UdtCnnType.Insertion, tr))
        ' MinId 1 inside the transaction sees Ids 1 to 4.
        Assert.Equal(4, comp.FuncSPRtnDS(cn, "p_spname_get", Values("@pMinId"), Values(1), tr).Tables(0).Rows.Count)
        comp.FuncRollBackTrans(tr)
        ' After the rollback Id 4 is gone, so MinId 3 finds gamma alone.
        Dim ds As DataSet = comp.FuncSPRtnDS(cn, "p_spname_get", Values("@pMinId"), Values(3))
        Assert.Equal(1, ds.Tables(0).Rows.Count)
        Assert.Equal("gamma", ds.Tables(0).Rows(0)("Name"))
    End Sub

    <Theory, MemberData(NameOf(DataAccessTests.Types), MemberType:=GetType(DataAccessTests))>
    Public Sub UpdXMLInDB_InsertsTheRowsOfTheFile(ByVal udtType As DataAccess.UdtDataAccessType)
        Dim cn As Object = Nothing
        Dim da As DataAccess = Open(udtType, cn)
        Dim strTable As String = NewTable("updxml" & udtType)
        ' Adding 10 to Id makes the copies 11 and 12, clear of the seeded keys 1 and 2.
        Dim dt As DataTable = da.FuncReturnDataTbl("SELECT Id + 10 AS Id, Name, Amount FROM " & strTable, cn)
        ' The table name is written into the file along with the rows. It is set to the real
        ' table's name, which is where the rows are found afterwards.
        dt.TableName = strTable
        Dim strFile As String = Path.GetTempFileName()
        da.FuncUpdInXMLFile(dt, strFile)
        Assert.True(da.FuncUpdXMLInDB(strFile, cn))
        Dim dtAll As DataTable = da.FuncReturnDataTbl("SELECT Id, Name, Amount FROM " & strTable & " ORDER BY Id", cn)
        ' The table now holds Ids 1, 2, 11 and 12. Row index 2 is Id 11, copied from alpha with
        ' Amount 1.50, and Id 12's NULL Amount survives the file as DBNull.
        Assert.Equal(4, dtAll.Rows.Count)
        Assert.Equal(11, dtAll.Rows(2)("Id"))
        Assert.Equal(1.5D, CDec(dtAll.Rows(2)("Amount")))
        Assert.Equal(DBNull.Value, dtAll.Rows(3)("Amount"))
    End Sub

    <Fact>
    Public Sub FillDataset_RecordsetRowsLandInTheNamedTable()
        Dim cn As Object = Nothing
        Dim da As DataAccess = Open(DataAccess.UdtDataAccessType.OLE, cn)
        Dim rs As New ADODB.Recordset
        ' The recordset runs the query on a connection of its own, built from this OLE DB string,
        ' not on cn.
        rs.Open("SELECT Id, Name FROM " & NewTable("recordset") & " ORDER BY Id", "Provider=SQLOLEDB;" & ConnString)
        ' FuncFillDataset puts the recordset's rows into a table named Items.
        Dim ds As DataSet = da.FuncFillDataset(rs, "Items")
        Assert.Equal(2, ds.Tables("Items").Rows.Count)
        Assert.Equal("beta", ds.Tables("Items").Rows(1)("Name"))
    End Sub

End Class
