Imports System.IO
Imports Xunit
Imports JalbeNor.SELVEVIK.JalbeNor

' Jobs that need no server: XML files in and out, XSL output.
Public Class XmlFileTests

    ''' <summary>
    ''' Builds a fresh two-row table on each call. Its name, Item, is the table name the reads below
    ''' look up and the element the stylesheet's //Item selects, because DataSet.WriteXml names each
    ''' row element after its table.
    ''' </summary>
    Private Shared Function NewTable() As DataTable
        Dim dt As New DataTable("Item")
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name", GetType(String))
        dt.Rows.Add(1, "alpha")
        dt.Rows.Add(2, "beta")
        Return dt
    End Function

    <Fact>
    Public Sub UpdInXMLFile_DataSetAndDataTable_ReadBackByFillDataset()
        Dim da As New DataAccess
        ' The same temp path takes every write in this test, so each FuncFillDataset call checks
        ' the write just before it.
        Dim strFile As String = Path.GetTempFileName()
        Dim ds As New DataSet("Items")
        ds.Tables.Add(NewTable())
        Assert.True(da.FuncUpdInXMLFile(ds, strFile))
        ' The DataAccess call is expected to set the caller's variable to Nothing, which is why a
        ' new DataSet is built before the next call.
        Assert.Null(ds)
        ' The component itself leaves the caller's DataSet in place.
        ds = New DataSet("Items")
        ds.Tables.Add(NewTable())
        Assert.True(New OleDBComponent().FuncUpdInXMLFile(ds, strFile))
        Assert.NotNull(ds)
        Dim dsRead As DataSet = da.FuncFillDataset(strFile)
        Assert.Equal(2, dsRead.Tables("Item").Rows.Count)
        Assert.Equal("beta", dsRead.Tables("Item").Rows(1)("Name"))

        Dim dt As DataTable = NewTable()
        Assert.True(da.FuncUpdInXMLFile(dt, strFile))
        dsRead = da.FuncFillDataset(strFile)
        ' Id was written as an Integer but is expected back as the string "1".
        Assert.Equal("1", dsRead.Tables("Item").Rows(0)("Id"))
        Assert.Equal("alpha", dsRead.Tables("Item").Rows(0)("Name"))
        ' The OLE path writes a table that sits in no DataSet just the same.
        da.propDBType = DataAccess.UdtDataAccessType.OLE
        ' Deleting the file first means the read below can only see what the OLE path wrote.
        File.Delete(strFile)
        Assert.True(da.FuncUpdInXMLFile(NewTable(), strFile))
        Assert.Equal("beta", da.FuncFillDataset(strFile).Tables("Item").Rows(1)("Name"))
    End Sub

    <Fact>
    Public Sub ReturnTXTAndHTMLFile_TransformEachCall_MissingStylesheetThrows()
        Dim comp As New SQLComponent
        Dim strXml As String = Path.GetTempFileName()
        Dim strXsl As String = Path.GetTempFileName()
        Dim strOut As String = Path.GetTempFileName()
        Dim ds As New DataSet("Items")
        ds.Tables.Add(NewTable())
        ds.WriteXml(strXml)
        ' The text-output stylesheet writes each Item's Name followed by a semicolon, so the two
        ' rows give "alpha;beta;".
        File.WriteAllText(strXsl, "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" &
            "<xsl:output method=""text""/><xsl:template match=""/""><xsl:for-each select=""//Item""><xsl:value-of select=""Name""/>;</xsl:for-each></xsl:template></xsl:stylesheet>")

        Assert.True(comp.FuncReturnTXTFile(strXml, strOut, strXsl))
        Assert.Equal("alpha;beta;", File.ReadAllText(strOut))
        ' Removing the TXT output means the next assertion can only pass on what the HTML call
        ' writes.
        File.Delete(strOut)
        Assert.True(comp.FuncReturnHTMLFile(strXml, strOut, strXsl))
        Assert.Equal("alpha;beta;", File.ReadAllText(strOut))
        ' A path with ".missing" appended names no existing stylesheet. The call is wrapped in a
        ' lambda so ThrowsAny can catch the exception.
        Assert.ThrowsAny(Of Exception)(Function() comp.FuncReturnTXTFile(strXml, strOut, strXsl & ".missing"))
    End Sub

End Class
