Imports System.Data.OleDb
Imports System.Xml
Imports System.Xml.Xsl
Imports ADODB

Namespace JalbeNor
''' <summary>
''' Inheriting MarshalByRefObject lets callers in another application domain use an instance through
''' a proxy instead of a copy.
''' </summary>
Public Class OleDBComponent
    Inherits System.MarshalByRefObject

    ''' <summary>
    ''' These fields are scratch state shared by every method, and each call reassigns them, so one
    ''' instance serves one call at a time.
    ''' </summary>
    Dim dsObj As DataSet
    Dim dtObj As DataTable
    Dim cmdOleDB As OleDbCommand
    Dim daOLE As New OleDbDataAdapter
    Dim drOLE As OleDbDataReader
    Dim cbOLE As OleDbCommandBuilder
    Dim xsltObj As New XslTransform

    ''' <summary>
    ''' Members number from 0 in declaration order, so these values do not match
    ''' System.Data.IsolationLevel. FuncBeginTrans takes the System.Data type, and converting one to
    ''' the other by number gives a different level.
    ''' </summary>
    Public Enum UdtIsolationLevel As Integer
        Chaos
        ReadCommitted
        ReadUnCommitted
        Repeatableread
        Serializable
        Unspecified
    End Enum

    ''' <summary>
    ''' Only Seletion is tested by the stored procedure methods; every other member runs
    ''' ExecuteNonQuery.
    ''' </summary>
    Public Enum UdtCnnType As Integer
        Seletion
        Insertion
        Updation
        Deletion
    End Enum

    Public Function FuncOpenConnection(ByVal Connstr As String, _
                ByRef cnObj As OleDbConnection) As Boolean
        Try
            ' ConnectionString can only be set on a closed connection, so an open one is closed
            ' first. Anything pending on it, such as a local transaction or an open reader, ends
            ' with that close.
            If cnObj.State = ConnectionState.Open Then  'If Connection is open then close it
                cnObj.Close()
                'Then change ConnectionString to specified strConnStrObj
                cnObj.ConnectionString = Connstr
                cnObj.Open()    'And open again the connection
            Else
                cnObj.ConnectionString = Connstr    'But if the connection is not open, do not close it and straight open it
                cnObj.Open()
            End If
            ' Only True is ever returned; every failure reaches the caller as the rethrown
            ' exception.
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FuncReturnDataset(ByVal strQry As String, _
                ByRef cnObj As OleDbConnection) As DataSet

        '<returns>DataSet</returns>
        '<remarks>
        'Returns the DataSet object for a given Select Query.
        '</remarks>

        Try
            dsObj = New DataSet
            cmdOleDB = New OleDbCommand(strQry, cnObj)
            daOLE = New OleDbDataAdapter(cmdOleDB)
            ' Fill opens a closed connection and closes it again afterwards. An already open
            ' connection is left open.
            daOLE.Fill(dsObj)    'Fill Dataset with Dataadapter object
            Return dsObj
        Catch ex As Exception
            Throw
        Finally
            ' Return has already captured the DataSet before Finally runs, so clearing the field
            ' here does not clear what the caller receives.
            cmdOleDB = Nothing    'Destroy the objects
            daOLE = Nothing
            dsObj = Nothing
        End Try

    End Function

    Public Function FuncReturnDataset(ByVal strQry As String, _
                ByRef cnObj As OleDbConnection, _
                ByRef objTrans As OleDbTransaction) As DataSet

        '<returns>DataSet</returns>
        '<remarks>
        'Returns the DataSet object for a given Select Query.
        '</remarks>

        Try
            dsObj = New DataSet
            cmdOleDB = New OleDbCommand(strQry, cnObj)
            ' A connection with a pending local transaction rejects commands that do not carry it,
            ' so each transaction overload sets Transaction before executing.
            cmdOleDB.Transaction = objTrans
            daOLE = New OleDbDataAdapter(cmdOleDB)
            daOLE.Fill(dsObj)    'Fill Dataset with Dataadapter object
            Return dsObj
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing    'Destroy the objects
            daOLE = Nothing
            dsObj = Nothing
        End Try

    End Function

    Public Function FuncReturnDataTbl(ByVal strQry As String, _
                ByRef cnObj As OleDbConnection) As DataTable

        '<returns>DataTable</returns>
        '<remarks>
        'Returns the DataTable object for a given Select Query.
        '</remarks>

        Try
            dsObj = New DataSet
            dtObj = New DataTable
            cmdOleDB = New OleDbCommand(strQry, cnObj)
            daOLE = New OleDbDataAdapter(cmdOleDB)
            daOLE.Fill(dsObj)    'Fill Dataset with Dataadapter object
            ' A statement that returns no result set leaves the DataSet without tables, so
            ' Tables(0) throws. The table returned still belongs to this DataSet.
            dtObj = dsObj.Tables(0)
            Return dtObj
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
            daOLE = Nothing
            dsObj = Nothing
            dtObj = Nothing
        End Try
    End Function

    Public Function FuncReturnDataTbl(ByVal strQry As String, _
                ByRef cnObj As OleDbConnection, _
                ByRef objTrans As OleDbTransaction) As DataTable

        '<returns>DataTable</returns>
        '<remarks>
        'Returns the DataTable object for a given Select Query.
        '</remarks>

        Try
            dsObj = New DataSet
            dtObj = New DataTable
            cmdOleDB = New OleDbCommand(strQry, cnObj)
            cmdOleDB.Transaction = objTrans
            daOLE = New OleDbDataAdapter(cmdOleDB)
            daOLE.Fill(dsObj)    'Fill Dataset with Dataadapter object
            ' Tables(0) throws when the statement returns no result set. The returned table stays
            ' attached to its DataSet.
            dtObj = dsObj.Tables(0)
            Return dtObj
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
            daOLE = Nothing
            dsObj = Nothing
            dtObj = Nothing
        End Try
    End Function

    Public Function FuncReturnDataColl(ByVal strQry As String, _
                ByRef cnObj As OleDbConnection) As Collection()

        '<returns>in this sub, returns the object collection value</returns>
        '<remarks>
        'Returns the collection object from the given Select Query in O(R*C) complexity
        'where R is row cardinality and C is column cardinality.
        'Get complexity as O(R) where, result as Collection column of selected column.
        'To get complexity O(R), use FuncReturnDataTbl() and handle the values.
        '</remarks>

        Dim Coll() As Collection
        Dim iColCnt As Integer
        Dim I, m, iRowCnt As Integer
        Try
            dsObj = New DataSet
            cmdOleDB = New OleDbCommand(strQry, cnObj)
            daOLE = New OleDbDataAdapter(cmdOleDB)

            daOLE.Fill(dsObj)    'Fill Dataset with Dataadapter object

            ' Zero rows gives ReDim Coll(0 To -1), an empty array, not Nothing.
            iRowCnt = dsObj.Tables(0).Rows.Count
            ReDim Coll(0 To iRowCnt - 1)
            iColCnt = dsObj.Tables(0).Columns.Count
            For m = 0 To iRowCnt - 1
                Coll(m) = New Collection
                ' Each row becomes a Collection keyed by column name. Items are reached by 1-based
                ' position in column order or by name, and database nulls arrive as DBNull.Value.
                For I = 0 To iColCnt - 1
                    Coll(m).Add(dsObj.Tables(0).Rows(m).Item(I), dsObj.Tables(0).Columns(I).ColumnName, , )
                Next I
            Next m
            Return Coll
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
            daOLE = Nothing
        End Try
    End Function

    Public Function FuncReturnDataColl(ByVal strQry As String, _
                ByRef cnObj As OleDbConnection, _
                ByRef objTrans As OleDbTransaction) As Collection()

        '<returns>in this sub, returns the object collection value</returns>
        '<remarks>
        'Returns the collection object from the given Select Query in O(R*C) complexity
        'where R is row cardinality and C is column cardinality.
        'Get complexity as O(R) where, result as Collection column of selected column.
        'To get complexity O(R), use FuncReturnDataTbl() and handle the values.
        '</remarks>

        Dim Coll() As Collection
        Dim iColCnt As Integer
        Dim I, m, iRowCnt As Integer
        Try
            dsObj = New DataSet
            cmdOleDB = New OleDbCommand(strQry, cnObj)
            cmdOleDB.Transaction = objTrans
            daOLE = New OleDbDataAdapter(cmdOleDB)

            daOLE.Fill(dsObj)    'Fill Dataset with Dataadapter object

            iRowCnt = dsObj.Tables(0).Rows.Count
            ReDim Coll(0 To iRowCnt - 1)
            iColCnt = dsObj.Tables(0).Columns.Count
            For m = 0 To iRowCnt - 1
                Coll(m) = New Collection
                For I = 0 To iColCnt - 1
                    Coll(m).Add(dsObj.Tables(0).Rows(m).Item(I), dsObj.Tables(0).Columns(I).ColumnName, , )
                Next I
            Next m
            Return Coll
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
            daOLE = Nothing
        End Try
    End Function


    Public Function FuncReturnXMLFile(ByVal strqry As String, _
                ByRef cnObj As OleDbConnection, _
                ByVal strSourceFile As String) As Boolean

        '<returns>Boolean</returns>
        '<remarks>
        'Creates an xml file from given select query. WriteXML function is used for creating the xml file.
        'Xml file location and name is specified by variable strSourceFile</remarks>

        Try
            dsObj = New DataSet
            cmdOleDB = New OleDbCommand(strqry, cnObj)
            daOLE = New OleDbDataAdapter(cmdOleDB)

            daOLE.Fill(dsObj)    'Fill Dataset with Dataadapter object
            ' WriteXml(String) replaces any existing file and writes the data without an inline
            ' schema. Reading it back with FuncFillDataset therefore infers every column as a
            ' string.
            dsObj.WriteXml(strSourceFile)
            Return True
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
            daOLE = Nothing
            dsObj = Nothing
        End Try


    End Function

    Public Function FuncAffectedRowCnt(ByVal strQry As String, _
                ByRef cnObj As OleDbConnection) As Integer
        '<returns>Integer</returns>
        '<remarks>
        'Returns the number of rows affected when you pass the Insertion/Updation/Deletion queries.
        '</remarks>

        Try
            cmdOleDB = New OleDbCommand(strQry, cnObj)
            ' Gives the rows affected by INSERT, UPDATE and DELETE; other kinds of statement
            ' return -1.
            Return (cmdOleDB.ExecuteNonQuery)
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
        End Try
    End Function

    Public Function FuncAffectedRowCnt(ByVal strQry As String, _
                ByRef cnObj As OleDbConnection, _
                ByRef objTrans As OleDbTransaction) As Integer
        '<returns>Integer</returns>
        '<remarks>
        'Returns the number of rows affected when you pass the Insertion/Updation/Deletion queries.
        '</remarks>

        Try
            cmdOleDB = New OleDbCommand(strQry, cnObj)
            cmdOleDB.Transaction = objTrans
            ' Same count rule as above, run inside objTrans.
            Return (cmdOleDB.ExecuteNonQuery)
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
        End Try
    End Function

    Public Function FuncGetRecordCount(ByRef dsObj As DataSet) As Integer

        '<returns>Integer</returns>
        '<remarks>
        'Gives the total number of rows in a given Dataset object.
        '</remarks>

        Try
            ' A DataSet without tables throws here instead of returning 0.
            Return (dsObj.Tables(0).Rows.Count)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FuncGetRecordCount(ByRef dsObj As DataSet, _
                ByVal strTableName As String) As Integer

        '<returns>Integer</returns>
        '<remarks>
        'Gives the total number of rows in a table of the given Dataset object.
        '</remarks>

        Try
            ' Tables(name) returns Nothing for an unknown name, so a missing table throws
            ' NullReferenceException.
            Return (dsObj.Tables(strTableName).Rows.Count)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FuncGetRecordCount(ByRef dtObj As DataTable) As Integer

        '<returns>Integer</returns>
        '<remarks>
        'Gives the total number of rows in a given DataTable object.
        '</remarks>

        Try
            Return (dtObj.Rows.Count)
        Catch ex As Exception
            Throw
        End Try
    End Function


    Public Function FuncGetRecordCount(ByRef drOLE As OleDbDataReader) As Integer

        '<returns>Integer</returns>
        '<remarks>
        'Gives the total number of rows in a given DataReader object.
        '</remarks>

        Dim i As Integer

        Try
            ' This consumes the caller's reader. Afterwards it sits past the last row, no rows
            ' remain to read, and it is not closed here.
            While drOLE.Read()
                i += 1
            End While
            Return (i)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FuncGetRecordCount(ByVal strqry As String, _
                ByRef cnObj As OleDbConnection) As Integer

        '<returns>Integer</returns>
        '<remarks>
        'Returns the total records count of a query.
        '</remarks>

        Dim i As Integer

        Try
            cmdOleDB = New OleDbCommand(strqry, cnObj)
            drOLE = cmdOleDB.ExecuteReader()    'And execute the query
            ' Counting walks every row of the result on the client, so the cost grows with the
            ' size of the result.
            While drOLE.Read()
                i += 1
            End While
            Return (i)
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
            ' An OLE DB connection serves one open reader at a time, so leaving this one open
            ' would block the next command on cnObj. If ExecuteReader threw, drOLE is still
            ' Nothing and Close is skipped.
            If Not drOLE Is Nothing Then drOLE.Close() 'Always close the Datareader
            drOLE = Nothing
        End Try
    End Function

    Public Function FuncGetRecordCount(ByVal strqry As String, _
                ByRef cnObj As OleDbConnection, _
                ByRef objTrans As OleDbTransaction) As Integer

        '<returns>Integer</returns>
        '<remarks>
        'Returns the total records count of a query.
        '</remarks>

        Dim i As Integer

        Try
            cmdOleDB = New OleDbCommand(strqry, cnObj)
            cmdOleDB.Transaction = objTrans
            drOLE = cmdOleDB.ExecuteReader()    'And execute the query
            While drOLE.Read()
                i += 1
            End While
            Return (i)
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
            If Not drOLE Is Nothing Then drOLE.Close() 'Always close the Datareader
            drOLE = Nothing
        End Try
    End Function

    Public Function FuncRecordExists(ByRef drOLE As OleDbDataReader) As Boolean

        '<returns>Boolean</returns>
        '<remarks>
        'Returns True if the given DataReader object is not having zero records, otherwise returns False.
        '</remarks>

        Try
            ' Read advances the caller's reader. On True the first row has been consumed, and the
            ' next Read returns the second row.
            If drOLE.Read Then
                Return (True)
            Else
                Return (False)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FuncRecordExists(ByRef dtObj As DataTable) As Boolean

        '<returns>Boolean</returns>
        '<remarks>
        'Returns True if the given DataTable object is not having zero records, otherwise returns False.
        '</remarks>

        Try
            If dtObj.Rows.Count > 0 Then
                Return (True)
            Else
                Return (False)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FuncRecordExists(ByRef dsObj As DataSet) As Boolean

        '<returns>Boolean</returns>
        '<remarks>
        'Returns True if the given DataTable object is not having zero records, otherwise returns False.
        '</remarks>

        Try
            If dsObj.Tables(0).Rows.Count > 0 Then
                Return (True)
            Else
                Return (False)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FuncRecordExists(ByRef dsObj As DataSet, ByVal strTableName As String) As Boolean

        '<returns>Boolean</returns>
        '<remarks>
        'Returns True if the given DataTable object is not having zero records, otherwise returns False.
        '</remarks>

        Try
            ' An unknown table name yields Nothing from Tables(name), so this throws instead of
            ' returning False.
            If dsObj.Tables(strTableName).Rows.Count <> 0 Then
                Return (True)
            Else
                Return (False)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FuncRecordExists(ByVal strqry As String, _
                ByRef cnObj As OleDbConnection) As Boolean

        '<returns>Boolean</returns>
        '<remarks>
        'Returns True if the given Select query is returning any records, otherwise returns False.
        '</remarks>

        Try
            cmdOleDB = New OleDbCommand(strqry, cnObj)
            drOLE = cmdOleDB.ExecuteReader()
            If drOLE.Read Then
                Return (True)
            Else
                Return (False)
            End If
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
            If Not drOLE Is Nothing Then drOLE.Close() 'Always close the Datareader
            drOLE = Nothing
        End Try
    End Function

    Public Function FuncRecordExists(ByVal strqry As String, _
            ByRef cnObj As OleDbConnection, _
            ByRef objTrans As OleDbTransaction) As Boolean

        '<returns>Boolean</returns>
        '<remarks>
        'Returns True if the given Select query is returning any records, otherwise returns False.
        '</remarks>

        Try
            cmdOleDB = New OleDbCommand(strqry, cnObj)
            cmdOleDB.Transaction = objTrans
            drOLE = cmdOleDB.ExecuteReader()
            If drOLE.Read Then
                Return (True)
            Else
                Return (False)
            End If
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
            If Not drOLE Is Nothing Then drOLE.Close() 'Always close the Datareader
            drOLE = Nothing
        End Try
    End Function

    Public Function FuncUpdInXMLFile(ByRef dsObj As DataSet, _
                ByVal strSourceFile As String) As Boolean

        '<returns>Boolean</returns>
        '<remarks>
        'WriteXML function is used for creating the xml file.
        'Writes the .xml file by updating rows by opening individual record operation(RAD tool)
        '</remarks>

        Try
            dsObj.WriteXml(strSourceFile)    'Write the new data into xml file
            Return (True)
        Catch ex As Exception
            Throw
        Finally
            Me.dsObj = Nothing    'Destroy the objects
        End Try
    End Function

    Public Function FuncUpdInXMLFile(ByRef dtObj As DataTable, _
                ByVal strSourceFile As String) As Boolean

        '<returns>Boolean</returns>
        '<remarks>
        'WriteXML function is used for creating the xml file.
        'Writes the .xml file by updating rows by opening individual record operation(RAD tool)
        '</remarks>

        Try
            ' A copy of dtObj goes into a new DataSet, as in SQLComponent, so a table that sits in
            ' no DataSet is written too, and only dtObj is written.
            dsObj = New DataSet
            dsObj.Tables.Add(dtObj.Copy())
            dsObj.WriteXml(strSourceFile)    'Write the new data into xml file
            Return (True)
        Catch ex As Exception
            Throw
        Finally
            dsObj = Nothing    'Destroy the objects
        End Try
    End Function

    Public Function FuncUpdXMLInDB(ByVal strSourceFile As String, ByRef cnObj As OleDbConnection) As Boolean

        '<returns>Boolean</returns>
        '<remarks>
        'Updates the database from xml file data, after making the changes in xml file.
        'Funtion is accurate for single table updation.
        '</remarks>

        Try
            dsObj = New DataSet
            Dim xmlRdr As New XmlTextReader(strSourceFile)
            xmlRdr.XmlResolver = Nothing    'Do not resolve external entities
            ' The inner Try closes the file even when ReadXml throws, before the exception reaches
            ' the outer Catch.
            Try
                dsObj.ReadXml(xmlRdr)    'Read the data from xml file
            Finally
                xmlRdr.Close()
            End Try
            ' As its SQL twin: the file's first table, selected on cnObj under its own name.
            daOLE = New OleDbDataAdapter(New OleDbCommand("SELECT * FROM [" & dsObj.Tables(0).TableName & "]", cnObj))
            cbOLE = New OleDbCommandBuilder(daOLE)
            daOLE.Update(dsObj.Tables(0))    'Now write the new data into database
            Return (True)
        Catch ex As Exception
            Throw
        Finally
            cbOLE = Nothing    'Destroy the objects
            dsObj = Nothing
            daOLE = Nothing
        End Try
    End Function

    Public Function FuncBeginTrans(ByRef cnObj As OleDbConnection) As OleDbTransaction

        '<returns>OleDbTransaction</returns>
        '<remarks>
        'Funtion treats all the related database operations as an atomic operations by using transactions.        
        'Various overloaded versions of BeginTransaction() methods is available depending upon requirement.
        'Used to start a database transaction.
        '</remarks>
        Try
            ' The connection must be open, and OLE DB allows one local transaction per connection
            ' at a time. A second BeginTransaction before Commit or Rollback throws.
            Return (cnObj.BeginTransaction())
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' The result is typed As Object, so callers cast it to OleDbTransaction before passing it to
    ''' the objTrans overloads.
    ''' </summary>
    Public Function FuncBeginTrans(ByRef cnObj As OleDbConnection, ByRef strIsoLevel As IsolationLevel) As Object

        '<returns>OleDbTransaction</returns>
        '<remarks>
        'Funtion treats all the related database operations as an atomic operations by using transactions.        
        'Various overloaded versions of BeginTransaction() methods is available depending upon requirement.
        'Used to start a database transaction.
        '</remarks>

        Try
            Return (cnObj.BeginTransaction(strIsoLevel))
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FuncCommitTrans(ByRef objTrans As OleDbTransaction) As Object

        '<returns>Void</returns>
        '<remarks>
        'Used for commit the transactions.
        '</remarks>

        Try
            ' After Commit the transaction object cannot be used again; start a new one with
            ' FuncBeginTrans. The function itself returns Nothing.
            objTrans.Commit()
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FuncRollBackTrans(ByRef objTrans As OleDbTransaction) As Object

        '<returns>Void</returns>
        '<remarks>
        'Used for roll back the transactions.
        '</remarks>

        Try
            ' A rolled back transaction cannot be reused either, and Nothing is returned.
            objTrans.Rollback()
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FuncFillDataset(ByRef strXMLFile As String) As DataSet

        '<returns>DataSet</returns>
        '<remarks>
        'This function pulls the data from xml file to a dataset object.
        'This overloading function reads schema and data both from xml file.
        'DataSet object's ReadXml function is used for reading the data from xml.
        '</remarks>

        Try
            dsObj = New DataSet
            Dim xmlRdr As New XmlTextReader(strXMLFile)
            xmlRdr.XmlResolver = Nothing    'Do not resolve external entities
            ' The reader is closed whether or not ReadXml succeeds, so the file is not left open
            ' on a malformed document.
            Try
                dsObj.ReadXml(xmlRdr)    'Read the data from xml file
            Finally
                xmlRdr.Close()
            End Try
            Return dsObj
        Catch ex As SystemException
            Throw
        End Try
    End Function

    Public Function FuncFillDataset(ByRef rs As Recordset, ByVal StrTableName As String) As DataSet

        '<returns>DataSet</returns>
        '<remarks>
        'This function pulls the data from recordset object to a dataset object.
        'This overloading function reads schema and data both from VB6.0 recordset object.
        'DataAdapter object's Fill function are used for reading the  data from recordser object.
        '</remarks>

        Try
            dsObj = New DataSet
            ' An adapter already held in daOLE is reused, and Finally clears it either way.
            If daOLE Is Nothing Then daOLE = New OleDbDataAdapter

            If StrTableName = "" Then
                daOLE.Fill(dsObj, rs, 0)    'Read the data from recordset object
            Else
                daOLE.Fill(dsObj, rs, StrTableName)
            End If
            Return dsObj
        Catch ex As Exception
            Throw
        Finally
            daOLE = Nothing    'Destroy the objects
        End Try
    End Function


    Public Function FuncGetParameters(ByRef cnObj As OleDbConnection, ByVal SPName As String) As Collection

        '<returns>in this sub, returns the paramter column</returns>
        '<remarks>
        'The operation return the refresh paramter of the given sp.</remarks>

        Dim iTotalParam, iCol As Integer
        Dim coll As Collection

        Try
            cmdOleDB = New OleDbCommand(SPName, cnObj)
            cmdOleDB.CommandType = CommandType.StoredProcedure
            ' DeriveParameters asks the database for the procedure's signature, which costs a
            ' round trip and needs an open connection.
            OleDbCommandBuilder.DeriveParameters(cmdOleDB)
            iTotalParam = cmdOleDB.Parameters.Count - 1
            coll = New Collection
            ' Parameter 0 is included here, so item 1 of this collection names parameter 0.
            ' FuncExecuteSP and FuncSPRtnDS start assigning values at parameter 1.
            For iCol = 0 To iTotalParam
                ' The name is both value and key, so callers can look a parameter up by name.
                ' Collection keys ignore case, and a repeated key throws ArgumentException.
                coll.Add(cmdOleDB.Parameters.Item(iCol).ParameterName, cmdOleDB.Parameters.Item(iCol).ParameterName, , )
            Next
            Return (coll)
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
            cbOLE = Nothing
        End Try
    End Function

    Public Function FuncExecuteSP(ByRef cnObj As OleDbConnection, _
            ByVal SPName As String, _
            ByRef ParamValCol As Collection, _
            ByRef strType As UdtCnnType) As Object

        '<returns>Object</returns>
        '<remarks>
        'This function execute the SP and sets the value to a specified Command object.
        'This operation return datareader object for selection, otherwise it returns number of rows affected.
        'The operation only can be used where database is oracle or MS SQL server.
        'In using MS SQL server sp with RETURN VALUE needs autofill facility 
        'of sqlcommand object for passing the return value.
        'In oracle the function can be used with or without return value
        'For correct return value result in oracle we need to create the parameter explicity 
        'by SQLDMO library. But in this case for validating the parameters is bound to specify 
        'the return value also as a parameter.
        '</remarks>

        Dim iTotalParam, I As Integer

        Try
            cmdOleDB = New OleDbCommand(SPName, cnObj)
            cmdOleDB.CommandType = CommandType.StoredProcedure
            OleDbCommandBuilder.DeriveParameters(cmdOleDB)
            iTotalParam = cmdOleDB.Parameters.Count - 1
            For I = 1 To iTotalParam 'set the out parameter
                cmdOleDB.Parameters.Item(I).Value = ParamValCol.Item(I)
            Next I
            If strType = UdtCnnType.Seletion Then
                ' The caller owns the returned reader and must close it; until then cnObj cannot
                ' run another command.
                Return (cmdOleDB.ExecuteReader())
            Else
                ' The count comes back boxed in Object, so callers convert it to Integer.
                Return (cmdOleDB.ExecuteNonQuery)
            End If
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
            cbOLE = Nothing
        End Try
    End Function

    Public Function FuncExecuteSP(ByRef cnObj As OleDbConnection, _
           ByVal SPName As String, _
           ByRef ParamValCol As Collection, _
           ByRef strType As UdtCnnType, _
           ByRef objTrans As OleDbTransaction) As Object

        '<returns>Object</returns>
        '<remarks>
        'This function execute the SP and sets the value to a specified Command object.
        'This operation return datareader object for selection, otherwise it returns number of rows affected.
        'The operation only can be used where database is oracle or MS SQL server.
        'In using MS SQL server sp with RETURN VALUE needs autofill facility 
        'of sqlcommand object for passing the return value.
        'In oracle the function can be used with or without return value
        'For correct return value result in oracle we need to create the parameter explicity 
        'by SQLDMO library. But in this case for validating the parameters is bound to specify 
        'the return value also as a parameter.
        '</remarks>

        Dim iTotalParam, I As Integer

        Try
            cmdOleDB = New OleDbCommand(SPName, cnObj)
            cmdOleDB.Transaction = objTrans
            cmdOleDB.CommandType = CommandType.StoredProcedure
            OleDbCommandBuilder.DeriveParameters(cmdOleDB)
            iTotalParam = cmdOleDB.Parameters.Count - 1
            For I = 1 To iTotalParam    'set the out parameter
                cmdOleDB.Parameters.Item(I).Value = ParamValCol.Item(I)
            Next I
            If strType = UdtCnnType.Seletion Then
                ' The reader runs inside objTrans and keeps the connection busy until the caller
                ' closes it.
                Return (cmdOleDB.ExecuteReader())
            Else
                Return (cmdOleDB.ExecuteNonQuery)
            End If
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
            cbOLE = Nothing
        End Try
    End Function

    Public Function FuncExecuteSP(ByRef cnObj As OleDbConnection, _
           ByVal SPName As String, _
           ByVal strType As UdtCnnType) As Object

        '<returns>Object</returns>
        '<remarks>
        'This function execute the SP.
        'This operation return datareader object for selection, otherwise it returns number of rows affected.
        'The operation only can be used where database is oracle or MS SQL server.
        'In using MS SQL server sp with RETURN VALUE needs autofill facility 
        'of sqlcommand object for passing the return value.
        'In oracle the function can be used with or without return value
        'For correct return value result in oracle we need to create the parameter explicity 
        'by SQLDMO library. But in this case for validating the parameters is bound to specify 
        'the return value also as a parameter.
        '</remarks>

        Try
            cmdOleDB = New OleDbCommand(SPName, cnObj)
            cmdOleDB.CommandType = CommandType.StoredProcedure
            ' No parameters are derived or set, so only procedures that need no arguments can run
            ' here.
            If strType = UdtCnnType.Seletion Then
                Return (cmdOleDB.ExecuteReader())
            Else
                Return (cmdOleDB.ExecuteNonQuery)
            End If
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
        End Try
    End Function

    Public Function FuncExecuteSP(ByRef cnObj As OleDbConnection, _
           ByVal SPName As String, _
           ByVal strType As UdtCnnType, _
           ByRef objTrans As OleDbTransaction) As Object

        '<returns>Object</returns>
        '<remarks>
        'This function execute the SP.
        'This operation return datareader object for selection, otherwise it returns number of rows affected.
        'The operation only can be used where database is oracle or MS SQL server.
        'In using MS SQL server sp with RETURN VALUE needs autofill facility 
        'of sqlcommand object for passing the return value.
        'In oracle the function can be used with or without return value
        'For correct return value result in oracle we need to create the parameter explicity 
        'by SQLDMO library. But in this case for validating the parameters is bound to specify 
        'the return value also as a parameter.
        '</remarks>

        Try
            cmdOleDB = New OleDbCommand(SPName, cnObj)
            cmdOleDB.Transaction = objTrans
            cmdOleDB.CommandType = CommandType.StoredProcedure
            If strType = UdtCnnType.Seletion Then
                Return (cmdOleDB.ExecuteReader())
            Else
                Return (cmdOleDB.ExecuteNonQuery)
            End If
        Catch ex As Exception
            Throw
        Finally
            cmdOleDB = Nothing
        End Try
    End Function


    Public Function FuncSPRtnDS(ByRef cnObj As OleDbConnection, _
            ByVal SPName As String, _
            ByVal ParamValCol As Collection) As DataSet
        '<returns>DataSet</returns>
        '<remarks>
        'This operation executes the related sp and parameter.
        'The function returns the dataset as output
        'The operation can be used for all sp associated with database and is bound to give the result
        'the sp returns as SELECT result.
        'In the case of XML FOR RAW  as result in oracle can be handled by executing the sp 
        'with ExecuteXMLReader() of OracleCommand object.
        'The returning xml data then can be accessed using DataReader object.
        'For correct return value result in oracle we need to create the parameter explicity 
        'by SQLDMO library. But in this case for validating the parameters is bound to specify 
        'the return value also as a parameter.
        '</remarks>

        Dim I, iTotalParam As Integer

        Try
            dsObj = New DataSet

            cmdOleDB = New OleDbCommand(SPName, cnObj)
            cmdOleDB.CommandType = CommandType.StoredProcedure
            OleDbCommandBuilder.DeriveParameters(cmdOleDB)
            iTotalParam = cmdOleDB.Parameters.Count - 1
            For I = 1 To iTotalParam 'set the out parameter
                cmdOleDB.Parameters.Item(I).Value = ParamValCol.Item(I)
            Next I
            daOLE = New OleDbDataAdapter(cmdOleDB)
            ' Each result set of the procedure becomes one table, named Table, Table1, Table2 and
            ' so on.
            daOLE.Fill(dsObj)    'Fill Dataset with Dataadapter object
            Return (dsObj)
        Catch ex As Exception
            Throw
        Finally
            dsObj = Nothing
            cmdOleDB = Nothing
            cbOLE = Nothing
            daOLE = Nothing
        End Try
    End Function

    Public Function FuncSPRtnDS(ByRef cnObj As OleDbConnection, _
           ByVal SPName As String, _
           ByVal ParamValCol As Collection, _
           ByRef objTrans As OleDbTransaction) As DataSet
        '<returns>DataSet</returns>
        '<remarks>
        'This operation executes the related sp and parameter.
        'The function returns the dataset as output
        'The operation can be used for all sp associated with database and is bound to give the result
        'the sp returns as SELECT result.
        'In the case of XML FOR RAW  as result in oracle can be handled by executing the sp 
        'with ExecuteXMLReader() of OracleCommand object.
        'The returning xml data then can be accessed using DataReader object.
        'For correct return value result in oracle we need to create the parameter explicity 
        'by SQLDMO library. But in this case for validating the parameters is bound to specify 
        'the return value also as a parameter.
        '</remarks>

        Dim I, iTotalParam As Integer

        Try
            dsObj = New DataSet

            cmdOleDB = New OleDbCommand(SPName, cnObj)
            cmdOleDB.Transaction = objTrans
            cmdOleDB.CommandType = CommandType.StoredProcedure
            OleDbCommandBuilder.DeriveParameters(cmdOleDB)
            iTotalParam = cmdOleDB.Parameters.Count - 1
            ' Same 1-based mapping as above. Parameter 0 is skipped and ParamValCol needs
            ' Parameters.Count - 1 items at least.
            For I = 1 To iTotalParam    'set the out parameter
                cmdOleDB.Parameters.Item(I).Value = ParamValCol.Item(I)
            Next I
            daOLE = New OleDbDataAdapter(cmdOleDB)
            daOLE.Fill(dsObj)    'Fill Dataset with Dataadapter object
            Return (dsObj)
        Catch ex As Exception
            Throw
        Finally
            dsObj = Nothing
            cmdOleDB = Nothing
            cbOLE = Nothing
            daOLE = Nothing
        End Try
    End Function

    Public Function FuncSPRtnDS(ByRef cnObj As OleDbConnection, ByVal SPName As String) As DataSet

        Try
            dsObj = New DataSet

            cmdOleDB = New OleDbCommand(SPName, cnObj)
            cmdOleDB.CommandType = CommandType.StoredProcedure
            daOLE = New OleDbDataAdapter(cmdOleDB)
            ' Result sets map to tables named Table, Table1 and onward; a procedure that returns
            ' none leaves the DataSet empty.
            daOLE.Fill(dsObj)    'Fill Dataset with Dataadapter object
            Return (dsObj)
        Catch ex As Exception
            Throw
        Finally
            dsObj = Nothing
            cmdOleDB = Nothing
            cbOLE = Nothing
        End Try
    End Function

    Public Function FuncSPRtnDS(ByRef cnObj As OleDbConnection, ByVal SPName As String, ByRef objTrans As OleDbTransaction) As DataSet

        Try
            dsObj = New DataSet

            cmdOleDB = New OleDbCommand(SPName, cnObj)
            cmdOleDB.Transaction = objTrans
            cmdOleDB.CommandType = CommandType.StoredProcedure
            daOLE = New OleDbDataAdapter(cmdOleDB)
            daOLE.Fill(dsObj)    'Fill Dataset with Dataadapter object
            Return (dsObj)
        Catch ex As Exception
            Throw
        Finally
            dsObj = Nothing
            cmdOleDB = Nothing
            cbOLE = Nothing
        End Try
    End Function

End Class
End Namespace
