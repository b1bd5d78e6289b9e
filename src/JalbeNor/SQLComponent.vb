Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml.Xsl
Imports ADODB
Imports System.Web.HttpContext

Namespace JalbeNor
    ''' <summary>
    ''' Methods build their command, adapter and DataSet in the shared fields below and clear them
    ''' in Finally, so one instance must not run two calls at the same time from different threads.
    ''' The caller owns the connection and any transaction. Apart from FuncOpenConnection, nothing
    ''' here calls Open or Close on cnObj. Inheriting MarshalByRefObject lets an instance be used
    ''' across application domain boundaries through a proxy instead of being copied.
    ''' </summary>
    Public Class SQLComponent
        Inherits System.MarshalByRefObject

#Region "Database and Variable Declaration"

        ''' <summary>
        ''' Only Selection changes behaviour in the FuncExecuteSP overloads, where it returns a
        ''' reader. Every other value, Insertion, Updation or Deletion alike, runs ExecuteNonQuery
        ''' and returns a row count.
        ''' </summary>
        Enum UdtCnnType
            Selection = 0
            Insertion = 1
            Updation = 2
            Deletion = 3
        End Enum

        Enum UdtIsolationLevel
            NeverBothersaboutthechange = 0
            ReadsCommittedDataOnly = 1
        End Enum

        ''' <summary>
        ''' SqlCommand.CommandTimeout is in seconds, so 12000 means 200 minutes per command, and 0
        ''' would mean no limit. Methods that set a timeout copy this value onto their command when
        ''' they build it.
        ''' </summary>
        Private CommandTimeout As Integer = 12000

        'in SQL Server
        Private objDS As DataSet
        Private objDT As DataTable
        Private cmdSQL As SqlCommand
        Private daSQL As New SqlDataAdapter
        Private drSQL As SqlDataReader
        Private cbSQL As SqlCommandBuilder
        Private ParamSQL As SqlParameter

        Dim xsltObj As New XslTransform

#End Region

#Region "Properties"

        ''' <summary>
        ''' The property is untyped, so Value arrives as Object and is converted to Integer on
        ''' assignment. A non-numeric value throws InvalidCastException. A new value applies only to
        ''' commands created after the change.
        ''' </summary>
        Public Property CmdTimeout()
            Get
                CmdTimeout = Me.CommandTimeout
            End Get
            Set(ByVal Value)
                Me.CommandTimeout = Value
            End Set
        End Property

#End Region 'properties

#Region "Database Operations"

#Region "Open Networked SQL Connection"

        '**************************************************************
        '* FUNCTION: FuncOpenConnection
        '*
        '* PARAMETERS   :   strCnn
        '*                  cnObj
        '* RETURNS      :   True           - If successful
        '**************************************************************
        Function FuncOpenConnection(ByVal strCnn As String, ByRef _
            cnObj As SqlConnection) As Boolean
            Try
                ' ConnectionString can only be changed while the connection is closed, so an open
                ' connection is closed first. Closing it rolls back any pending local transaction
                ' on it.
                If cnObj.State = ConnectionState.Open Then
                    cnObj.Close()
                    cnObj.ConnectionString = strCnn
                    cnObj.Open()
                Else
                    cnObj.ConnectionString = strCnn
                    cnObj.Open()
                End If
                ' The function never returns False; every failure is rethrown to the caller.
                FuncOpenConnection = True
            Catch ex As Exception
                Throw
            End Try
        End Function

#End Region

#Region "Fetch Data in DataTable/DataSet/Collection"

        '**************************************************************
        '* FUNCTION: FuncReturnDataset
        '*
        '* PARAMETERS   :   strQry  - contains SQL Query which returns Dataset e.g Select, Drop
        '*                  cnObj - Connection Object
        '* RETURNS: Dataset - if SQL Query succeeds
        '**************************************************************
        Function FuncReturnDataset(ByVal strQry As String, ByRef cnObj As SqlConnection) As DataSet
            Try
                objDS = New DataSet
                cmdSQL = New SqlCommand(strQry, cnObj)
                cmdSQL.CommandTimeout = Me.CommandTimeout
                daSQL = New SqlDataAdapter(cmdSQL)
                ' Fill opens cnObj if it is closed and closes it again afterwards. This means
                ' Fill-based methods work on a closed connection, unlike the ExecuteReader and
                ' ExecuteNonQuery methods, which need it open. Each result set of the batch
                ' becomes one table, named Table, Table1 and so on.
                daSQL.Fill(objDS)
                Return objDS
            Catch ex As Exception
                Throw
            Finally
                ' Clearing the field does not change what is returned, because the DataSet
                ' reference was taken as the return value before Finally runs.
                objDS = Nothing
                cmdSQL = Nothing
                daSQL = Nothing
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncReturnDataset
        '*
        '* PARAMETERS   :   strQry  - contains SQL Query which returns Dataset e.g Select, Drop
        '*                  cnObj - Connection Object
        '*                  objTrans - Sql Transaction object
        '* RETURNS: Dataset - if SQL Query succeeds
        '**************************************************************
        Function FuncReturnDataset(ByVal strQry As String, ByRef cnObj As SqlConnection, ByRef objTrans As SqlTransaction) As DataSet
            Try
                objDS = New DataSet
                ' objTrans must belong to cnObj. A transaction from another connection makes the
                ' execution throw InvalidOperationException.
                cmdSQL = New SqlCommand(strQry, cnObj, objTrans)
                cmdSQL.CommandTimeout = Me.CommandTimeout
                daSQL = New SqlDataAdapter(cmdSQL)
                daSQL.Fill(objDS)
                Return objDS
            Catch ex As Exception
                Throw
            Finally
                objDS = Nothing
                cmdSQL = Nothing
                daSQL = Nothing
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncReturnDataTbl
        '*
        '* PARAMETERS   :   strQry  - contains SQL Query which returns Dataset e.g Select, Drop
        '*                  cnObj - Connection Object
        '* RETURNS: DataTable - containing the Resultset
        '**************************************************************
        Function FuncReturnDataTbl(ByVal strQry As String, ByRef cnObj As SqlConnection) As DataTable
            Try
                objDS = New DataSet
                cmdSQL = New SqlCommand(strQry, cnObj)
                cmdSQL.CommandTimeout = Me.CommandTimeout
                daSQL = New SqlDataAdapter(cmdSQL)
                daSQL.Fill(objDS)
                ' Only the first result set is returned. A statement that produces no result set,
                ' such as an UPDATE or DROP, leaves the DataSet with no tables, and Tables(0)
                ' throws. The returned table still belongs to the local DataSet.
                objDT = objDS.Tables(0)
                Return objDT
            Catch ex As Exception
                Throw
            Finally
                objDS = Nothing
                objDT = Nothing
                cmdSQL = Nothing
                daSQL = Nothing
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncReturnDataTbl
        '*
        '* PARAMETERS   :   strQry  - contains SQL Query which returns DataTable e.g Select, Drop
        '*                  cnObj - Connection Object
        '*                  objTrans - SqlTransaction object
        '* RETURNS: DataTable - if SQL Query succeeds
        '**************************************************************
        Function FuncReturnDataTbl(ByVal strQry As String, ByRef cnObj As SqlConnection, ByRef objTrans As SqlTransaction) As DataTable
            Try
                objDS = New DataSet
                cmdSQL = New SqlCommand(strQry, cnObj)
                cmdSQL.Transaction = objTrans
                cmdSQL.CommandTimeout = Me.CommandTimeout
                daSQL = New SqlDataAdapter(cmdSQL)
                daSQL.Fill(objDS)
                objDT = objDS.Tables(0)
                Return objDT
            Catch ex As Exception
                Throw
            Finally
                objDS = Nothing
                objDT = Nothing
                cmdSQL = Nothing
                daSQL = Nothing
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncReturnDataColl
        '*
        '* PARAMETERS   :   strQry  - contains SQL Query which returns Dataset e.g Select, Drop
        '*                  cnObj - Connection Object
        '* RETURNS: Collection of Collection of DataColumns - if SQL Query succeeds
        '*************************************************************************
        Function FuncReturnDataColl(ByVal strQry As String, ByRef cnObj As SqlConnection) As Collection()
            Try
                objDS = New DataSet
                cmdSQL = New SqlCommand(strQry, cnObj)
                cmdSQL.CommandTimeout = Me.CommandTimeout
                daSQL = New SqlDataAdapter(cmdSQL)
                daSQL.Fill(objDS)

                Dim intRows As Integer = objDS.Tables(0).Rows.Count
                ' Visual Basic array bounds are upper bounds, so intRows - 1 gives exactly intRows
                ' slots. With no rows this becomes an array declared with bound -1, which is
                ' empty, and both loops are skipped.
                Dim arrDataColl(intRows - 1) As Collection
                Dim intColumns As Integer = objDS.Tables(0).Columns.Count
                Dim intLoop As Integer
                Dim intLoop_outer As Integer

                For intLoop = 0 To intRows - 1
                    arrDataColl(intLoop) = New Collection
                    For intLoop_outer = 0 To intColumns - 1
                        ' Each row becomes a Collection keyed by column name. Arrays are 0-based
                        ' but Collection is 1-based, so the first column is item 1. For 3 rows by
                        ' 2 columns the result is elements 0 to 2, each with items 1 and 2. NULL
                        ' cells are stored as DBNull.Value. Keys ignore case, so two columns whose
                        ' names differ only by case make Add throw.
                        arrDataColl(intLoop).Add _
                            (objDS.Tables(0).Rows(intLoop).Item(intLoop_outer), _
                              objDS.Tables(0).Columns(intLoop_outer).ColumnName)
                    Next
                Next

                Return arrDataColl
            Catch ex As Exception
                Throw
            Finally
                daSQL = Nothing
                cmdSQL = Nothing
                objDS = Nothing
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncReturnDataColl
        '*
        '* PARAMETERS   :   strQry  - contains SQL Query which returns Dataset e.g Select, Drop
        '*                  cnObj - Connection Object
        '*                  objTrans - r sql transaction object
        '* RETURNS: Collection of Collection of DataColumns - if SQL Query succeeds
        '************************************************************************************************
        Function FuncReturnDataColl(ByVal strQry As String, ByRef cnObj As SqlConnection, ByRef objTrans As SqlTransaction) As Collection()
            Try
                objDS = New DataSet
                cmdSQL = New SqlCommand(strQry, cnObj)
                cmdSQL.Transaction = objTrans
                cmdSQL.CommandTimeout = Me.CommandTimeout
                daSQL = New SqlDataAdapter(cmdSQL)
                daSQL.Fill(objDS)

                Dim intRows As Integer = objDS.Tables(0).Rows.Count
                Dim arrDataColl(intRows - 1) As Collection
                Dim intColumns As Integer = objDS.Tables(0).Columns.Count
                Dim intLoop As Integer
                Dim intLoop_outer As Integer

                For intLoop = 0 To intRows - 1
                    arrDataColl(intLoop) = New Collection
                    For intLoop_outer = 0 To intColumns - 1
                        arrDataColl(intLoop).Add _
                            (objDS.Tables(0).Rows(intLoop).Item(intLoop_outer), _
                              objDS.Tables(0).Columns(intLoop_outer).ColumnName)
                    Next
                Next

                Return arrDataColl
            Catch ex As Exception
                Throw
            Finally
                daSQL = Nothing
                cmdSQL = Nothing
                objDS = Nothing
            End Try
        End Function

#End Region

#Region "Fetch Data as XML/Text Files"

        '**************************************************************
        '* FUNCTION: FuncReturnXMLFile
        '*
        '* PARAMETERS   :   strQry  - contains SQL Query which returns Dataset e.g Select
        '*                  cnObj - Connection Object
        '* RETURNS: A XML file - containing the resultset of the Select Query
        '************************************************************************
        Function FuncReturnXMLFile(ByVal strqry As String, ByRef cnObj As SqlConnection, ByVal strSourceFile As String) As Boolean
            Try
                objDS = New DataSet
                cmdSQL = New SqlCommand(strqry, cnObj)

                daSQL = New SqlDataAdapter(cmdSQL)
                daSQL.Fill(objDS)

                objDS.WriteXml(strSourceFile)
                Return True
            Catch ex As Exception
                Throw
            Finally
                cmdSQL = Nothing
                daSQL = Nothing
                objDS = Nothing
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncReturnTXTFile
        '*
        '* PARAMETERS   :   strXMLFile - XML File
        '*                  strSourceFile - Text File
        '*                  strXSLFile - XSL File to be loaded
        '* RETURNS: True if the text file is written
        '************************************************************************
        Function FuncReturnTXTFile(ByVal strXMLFile As String, ByVal strSourceFile As String, ByVal strXSLFile As String) As Boolean
            Try
                xsltObj.Load(strXSLFile)
                xsltObj.Transform(strXMLFile, strSourceFile, Nothing)
                Return True
            Catch ex As Exception
                Throw
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncReturnHTMLFile
        '*
        '* PARAMETERS   :   strXMLFile - XML File
        '*                  strHTMLFile - HTML File
        '*                  strXSLFile - XSL File to be loaded
        '* RETURNS: True if the HTML file is written
        '************************************************************************
        Function FuncReturnHTMLFile(ByVal strXMLFile As String, ByVal strHTMLFile As String, ByVal strXSLFile As String) As Boolean
            Try
                xsltObj.Load(strXSLFile)
                xsltObj.Transform(strXMLFile, strHTMLFile, Nothing)
                Return True
            Catch ex As Exception
                Throw
            End Try
        End Function

#End Region

#Region "Fetch Data as no. of rows affected by an INSERT/UPDATE/DELETE"

        '**************************************************************
        '* FUNCTION: FuncAffectedRowCnt
        '*
        '* PARAMETERS   :   strQry - Contains the SQL Query whose Affected Row Count is to be fetched
        '*                  cnObj -  Connection Object
        '* RETURNS: No. of rows affected by the SQL Query if Successful
        '********************************************************************************************
        Function FuncAffectedRowCnt(ByVal strQry As String, ByRef cnObj As SqlConnection) As Integer
            Try
                cmdSQL = New SqlCommand(strQry, cnObj)
                cmdSQL.CommandTimeout = Me.CommandTimeout
                Return cmdSQL.ExecuteNonQuery()
            Catch ex As Exception
                Throw
            Finally
                cmdSQL = Nothing
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncAffectedRowCnt
        '*
        '* PARAMETERS   :   strQry - Contains the SQL Query whose Affected Row Count is to be fetched
        '*                  cnObj -  Connection Object
        '*                  objTrans - SqlTransaction Object
        '* RETURNS: No. of rows affected by the SQL Query if Successful
        '********************************************************************************************
        Function FuncAffectedRowCnt(ByVal strQry As String, ByRef cnObj As SqlConnection, ByRef objTrans As SqlTransaction) As Integer
            Try
                cmdSQL = New SqlCommand(strQry, cnObj)
                cmdSQL.Transaction = objTrans
                cmdSQL.CommandTimeout = Me.CommandTimeout
                Return cmdSQL.ExecuteNonQuery()
            Catch ex As Exception
                Throw
            Finally
                cmdSQL = Nothing
            End Try
        End Function

#End Region

#Region "Fetch no. of Records present in DataTable/Collection"

        '**************************************************************
        '* FUNCTION: FuncGetRecordCount
        '*
        '* PARAMETERS   :   objDS - Dataset Object
        '* RETURNS: No. of Records if connection is successful
        '*********************************************************************************
        Function FuncGetRecordCount(ByRef objDS As DataSet) As Integer
            Try
                ' Only the first table is counted, and a DataSet with no tables throws.
                Return objDS.Tables(0).Rows.Count
            Catch ex As Exception
                Throw
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncGetRecordCount
        '*
        '* PARAMETERS   :   objDS - Dataset Object
        '*                  strTableName - Table whose Rowcount is to be retrieved
        '* RETURNS: No. of Records if connection is successful
        '*********************************************************************************
        Function FuncGetRecordCount(ByRef objDS As DataSet, ByVal strTableName As String) As Integer
            Try
                ' Tables(name) returns Nothing when no table has that name, so an unknown name
                ' ends in NullReferenceException rather than a count of 0.
                Return objDS.Tables(strTableName).Rows.Count
            Catch ex As Exception
                Throw
            End Try
        End Function


        '**************************************************************
        '* FUNCTION: FuncGetRecordCount
        '*
        '* PARAMETERS   :   objDT - Datatable object
        '* RETURNS: No. of Records in the Datatable
        '*********************************************************************************
        Function FuncGetRecordCount(ByRef objDT As DataTable) As Integer
            Try
                Return objDT.Rows.Count
            Catch ex As Exception
                Throw
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncGetRecordCount
        '*
        '* PARAMETERS   :  drSQL - Sql Data Reader
        '* RETURNS: No. of Rows in the DataReader
        '*********************************************************************************
        Function FuncGetRecordCount(ByRef drSQL As SqlDataReader) As Integer
            Try
                Dim intCounter As Integer
                ' This consumes the reader: afterwards it is past its last row, so the rows cannot
                ' be read again. The reader is left open for the caller to close. Only the current
                ' result set is counted, and intCounter starts at 0, so an empty reader gives 0.
                While drSQL.Read()
                    intCounter = intCounter + 1
                End While
                Return intCounter
            Catch ex As Exception
                Throw
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncGetRecordCount
        '*
        '* PARAMETERS   :   strQry - Contains SQL Query which returns a row
        '*                  cnObj -  Connection Object
        '* RETURNS: No. of Rows in the resultset
        '********************************************************************************************
        Function FuncGetRecordCount(ByVal strqry As String, ByRef cnObj As SqlConnection) As Integer
            Try
                Dim intCounter As Integer
                cmdSQL = New SqlCommand(strqry, cnObj)
                drSQL = cmdSQL.ExecuteReader()
                ' Every row is fetched from the server just to be counted, so the time grows with
                ' the size of the result.
                While drSQL.Read()
                    intCounter = intCounter + 1
                End While
                Return intCounter
            Catch ex As Exception
                Throw
            Finally
                cmdSQL = Nothing
                ' Closing the reader frees cnObj for the next command. Finally runs after the
                ' return value is fixed, so the count is unaffected.
                If Not drSQL Is Nothing Then drSQL.Close()
                drSQL = Nothing
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncGetRecordCount
        '*
        '* PARAMETERS   :   strQry - Contains SQL Query which returns a row
        '*                  cnObj -  Connection Object
        '*                  objTrans - Sql Transaction Object
        '* RETURNS: No. of Rows in the resultset
        '********************************************************************************************
        Function FuncGetRecordCount(ByVal strqry As String, ByRef cnObj As SqlConnection, ByRef objTrans As SqlTransaction) As Integer
            Try
                Dim intCounter As Integer
                cmdSQL = New SqlCommand(strqry, cnObj)
                cmdSQL.Transaction = objTrans
                drSQL = cmdSQL.ExecuteReader
                While drSQL.Read()
                    intCounter = intCounter + 1
                End While
                Return intCounter
            Catch ex As Exception
                Throw
            Finally
                cmdSQL = Nothing
                If Not drSQL Is Nothing Then drSQL.Close()
                drSQL = Nothing
            End Try
        End Function

#End Region

#Region "Ckeck presence of records in DataTable/Collection"

        '**************************************************************
        '* FUNCTION: FuncRecordExists
        '*
        '* PARAMETERS   :  drSQL - Sql Data Reader
        '* RETURNS: True-  if Reader has Records, False -Otherwise
        '*********************************************************************************
        Function FuncRecordExists(ByRef drSQL As SqlDataReader) As Boolean
            Try
                ' A True result leaves the reader on its first row, so the caller's next Read
                ' moves to the second row. The first row must be read from the current position
                ' before calling Read again.
                If drSQL.Read Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncRecordExists
        '*
        '* PARAMETERS   :   objDT -Datatable
        '* RETURNS: True- if Records Exist in Datatable, False-otherwise
        '*********************************************************************************
        Function FuncRecordExists(ByRef objDT As DataTable) As Boolean
            Try
                If objDT.Rows.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncRecordExists
        '*
        '* PARAMETERS   :   ObjDS - DataSet Object
        '* RETURNS: True- if Records Exist in First Datatable of DataSet, False-otherwise
        '*********************************************************************************
        Function FuncRecordExists(ByRef ObjDS As DataSet) As Boolean
            Try
                ' Only the first table is checked; any further result sets are ignored.
                If ObjDS.Tables(0).Rows.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncRecordExists
        '*
        '* PARAMETERS   :   ObjDS -DataSet Object
        '*                  strTableName -Name of the table to be checked for Data
        '* RETURNS: True-if records exist in the Dataset
        '*********************************************************************************
        Function FuncRecordExists(ByRef ObjDS As DataSet, ByVal strTableName As String) As Boolean
            Try
                ' An unknown table name makes Tables return Nothing, so this throws
                ' NullReferenceException instead of returning False.
                If ObjDS.Tables(strTableName).Rows.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncRecordExists
        '*
        '* PARAMETERS   :   strQry - Contains SQL Query which returns a row
        '*                  cnObj -  Connection Object
        '* RETURNS: True - if record exists, False-if no record exists
        '********************************************************************************************
        Function FuncRecordExists(ByVal strqry As String, ByRef cnObj As SqlConnection) As Boolean
            Try
                cmdSQL = New SqlCommand(strqry, cnObj)
                cmdSQL.CommandTimeout = Me.CommandTimeout
                drSQL = cmdSQL.ExecuteReader()
                ' Only one row is fetched. The reader is closed in Finally, which discards any
                ' remaining rows.
                If drSQL.Read Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw
            Finally
                cmdSQL = Nothing
                If Not drSQL Is Nothing Then drSQL.Close()
                drSQL = Nothing
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncRecordExists
        '*
        '* PARAMETERS   :   strQry - Contains SQL Query which returns a row
        '*                  cnObj -  Connection Object
        '*                  objTrans - SqlTransaction Object
        '* RETURNS: True - if record exists, False-if no record exists
        '********************************************************************************************
        Function FuncRecordExists(ByVal strqry As String, ByRef cnObj As SqlConnection, ByRef objTrans As SqlTransaction) As Boolean
            Try
                cmdSQL = New SqlCommand(strqry, cnObj)
                cmdSQL.Transaction = objTrans
                cmdSQL.CommandTimeout = Me.CommandTimeout
                drSQL = cmdSQL.ExecuteReader()
                If drSQL.Read Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw
            Finally
                cmdSQL = Nothing
                If Not drSQL Is Nothing Then drSQL.Close()
                drSQL = Nothing
            End Try
        End Function

#End Region

#Region "XML/Text Files Operations"

        '**************************************************************
        '* FUNCTION: FuncUpdInXMLFile
        '*
        '* PARAMETERS   :   objds - Dataset containing the latest Data
        '*                  strSourceFile - The target file to be updated
        '* RETURNS: True if Successful
        '*******************************************************************
        Function FuncUpdInXMLFile(ByRef objds As DataSet, ByVal strSourceFile As String) As Boolean
            Try
                ' WriteXml replaces an existing file. It writes data only, without an inline
                ' schema, so column types are not kept when the file is read back.
                objds.WriteXml(strSourceFile)
                Return True
            Catch ex As Exception
                Throw
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncUpdInXMLFile
        '*
        '* PARAMETERS   :   objDT - DataTable containing the updated data
        '*                  strSourceFile - The target file to be updated
        '* RETURNS: True if Successful
        '*******************************************************************
        Function FuncUpdInXMLFile(ByRef objDT As DataTable, ByVal strSourceFile As String) As Boolean
            Try
                objDS = New DataSet
                ' A DataTable can belong to only one DataSet, so a copy is added. Adding objDT
                ' itself would throw if it already sits in a DataSet, as a table returned by
                ' FuncReturnDataTbl does.
                objDS.Tables.Add(objDT.Copy())
                objDS.WriteXml(strSourceFile)
                Return True
            Catch ex As Exception
                Throw
            Finally
                objDS = Nothing
            End Try
        End Function

#End Region

#Region "Update Data in XML File into Database"

        '**************************************************************
        '* FUNCTION: FuncUpdXMLInDB
        '*
        '* PARAMETERS   :   strSourceFile - XML File that contains the Data to be updated
        '*                  cnObj - connection object
        '* RETURNS  : True if Success
        ' ***************************************************************************************************************
        Function FuncUpdXMLInDB(ByVal strSourceFile As String, ByRef cnObj As SqlConnection) As Boolean
            Try
                objDS = New DataSet
                objDS.ReadXml(strSourceFile)
                ' Accurate for single table updation: the file's first table, named as in the
                ' database. The rows read from a plain XML file are new rows and are inserted.
                daSQL = New SqlDataAdapter("SELECT * FROM [" & objDS.Tables(0).TableName & "]", cnObj)
                cbSQL = New SqlCommandBuilder(daSQL)
                daSQL.Update(objDS.Tables(0))
                Return True
            Catch ex As Exception
                Throw
            Finally
                objDS = Nothing
                daSQL = Nothing
                cbSQL = Nothing
            End Try
        End Function

#End Region

#Region "Transaction Operations"

        '**************************************************************
        '* FUNCTION: FuncBeginTrans
        '*
        '* PARAMETERS   :   cnObj - Connection Object
        '* RETURNS: Transaction Object if Successfully begun
        '********************************************************************************************
        Function FuncBeginTrans(ByRef cnObj As SqlConnection) As SqlTransaction
            Try
                ' This uses the default ReadCommitted isolation, and cnObj must already be open. A
                ' second BeginTransaction on the same connection throws until the first is
                ' committed or rolled back, because SqlConnection does not support parallel
                ' transactions. Once the transaction has begun, every command on cnObj must carry
                ' it, which is why most methods have an objTrans overload.
                Return cnObj.BeginTransaction
            Catch ex As Exception
                Throw
            End Try
        End Function


        '**************************************************************
        '* FUNCTION: FuncBeginTrans
        '*
        '* PARAMETERS   :   cnObj - Connection Object
        '*                  strIsoLevel - Isolation Level of the Transaction
        '* RETURNS: Transaction Object if Successfully begun
        '**************************************************************************************************'
        Function FuncBeginTrans(ByRef cnObj As SqlConnection, ByVal strIsoLevel As UdtIsolationLevel) As SqlTransaction
            Try
                ' UdtIsolationLevel's own members; any other value is a System.Data.IsolationLevel,
                ' as DataAccess passes it.
                Select Case strIsoLevel
                    Case UdtIsolationLevel.NeverBothersaboutthechange
                        Return cnObj.BeginTransaction(IsolationLevel.ReadUncommitted)
                    Case UdtIsolationLevel.ReadsCommittedDataOnly
                        Return cnObj.BeginTransaction(IsolationLevel.ReadCommitted)
                    Case Else
                        Return cnObj.BeginTransaction(CType(strIsoLevel, IsolationLevel))
                End Select
            Catch ex As Exception
                Throw
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncCommitTrans
        '*
        '* PARAMETERS   :   objTrans - Transaction Object
        '* RETURNS: Nothing - if Successful
        '******************************************************************
        Function FuncCommitTrans(ByRef objTrans As SqlTransaction)
            Try
                ' After Commit or Rollback the transaction object cannot be used again, and cnObj
                ' accepts commands without a transaction. No return type is declared, so the
                ' function returns Nothing as Object.
                objTrans.Commit()
            Catch ex As Exception
                Throw
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncRollBackTrans
        '*
        '* PARAMETERS   :   objTrans - Transaction Object
        '* RETURNS: Nothing - if Successful
        '******************************************************************
        Function FuncRollBackTrans(ByRef objTrans As SqlTransaction)
            Try
                ' A rollback after the server has already ended the transaction throws; the
                ' exception is passed on unchanged.
                objTrans.Rollback()
            Catch ex As Exception
                Throw
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncRollBackTrans
        '*
        '* PARAMETERS   :   objTrans - Transaction Object
        '*                  strTransName - Name of the Transaction to be rolled Back
        '* RETURNS: Nothing if Successful
        '******************************************************************
        Function FuncRollBackTrans(ByRef objTrans As SqlTransaction, ByVal strTransName As String)
            Try
                ' strTransName must match a savepoint made with SqlTransaction.Save or the name
                ' given when the transaction began. Rolling back to a savepoint undoes only the
                ' work after it and leaves the transaction open.
                objTrans.Rollback(strTransName)
            Catch ex As Exception
                Throw
            End Try
        End Function

#End Region

#Region "Fetch data in Dataset from XML file"

        Function FuncFillDataset(ByVal strXMLFile As String) As DataSet

            Try
                objDS = New DataSet
                ' Without an inline schema, ReadXml infers the tables from the XML and every
                ' column comes back as String. A file written by FuncUpdInXMLFile reads back this
                ' way.
                objDS.ReadXml(strXMLFile)
                Return objDS
            Catch ex As Exception
                Throw
            End Try

        End Function

#End Region

#Region "Execute SP in Database"

        '********************************************************************
        '* FUNCTION: FuncGetParameters
        '*
        '* PARAMETERS   :   cnObj - Connection Object
        '*                  SPName - Name of the Stored Procedure
        '* RETURNS: Collection of Parameters, if Successful
        '********************************************************************
        Function FuncGetParameters(ByRef cnObj As SqlConnection, ByVal SPName As String) As Collection
            Try
                'get parameter count
                cmdSQL = New SqlCommand(SPName, cnObj)
                cmdSQL.CommandType = CommandType.StoredProcedure
                cmdSQL.CommandTimeout = Me.CommandTimeout
                ' DeriveParameters asks the server for the procedure's parameter list, which costs
                ' one extra round trip. It fills Parameters with @RETURN_VALUE first, then the
                ' declared parameters in order.
                System.Data.SqlClient.SqlCommandBuilder.DeriveParameters(cmdSQL)
                Dim intLoop As Integer = cmdSQL.Parameters.Count - 1

                'collection for cmd parameters
                Dim varParam As New Collection

                Dim intCnt As Integer
                For intCnt = 0 To intLoop
                    ' Every name, @RETURN_VALUE included, is stored as both value and key, so
                    ' callers can test for a parameter by name. Collection keys ignore case. The
                    ' loop starts at 0 here, so nothing is skipped.
                    varParam.Add(cmdSQL.Parameters.Item(intCnt).ParameterName, cmdSQL.Parameters.Item(intCnt).ParameterName)
                Next

                Return varParam
            Catch ex As Exception
                Throw
            Finally
                cmdSQL = Nothing
                cbSQL = Nothing
            End Try
        End Function

        '*******************************************************************************
        '* FUNCTION: FuncExecuteSP
        '*
        '* PARAMETERS   :   cnObj -     Connection Object
        '*                  SPName -    Name of the Stored Procedure
        '*                  ParamValCol -  Collection containing the Parameter Values
        '*                  strType     -  Connection Type of the SP e.g Selection,Insertion etc.
        '* RETURNS: DataReader if SP Returns Data, otherwise Nothing if Successful
        '*********************************************************************************************
        Function FuncExecuteSP(ByRef cnObj As SqlConnection, ByVal SPName As String, ByRef ParamValCol As Collection, ByRef strType As UdtCnnType)
            Try
                'creating sqlcommand object with sp name and connection
                cmdSQL = New SqlCommand(SPName, cnObj)

                'getting all parameters
                cmdSQL.CommandType = CommandType.StoredProcedure
                cmdSQL.CommandTimeout = Me.CommandTimeout
                System.Data.SqlClient.SqlCommandBuilder.DeriveParameters(cmdSQL)
                Dim intLoop As Integer = cmdSQL.Parameters.Count - 1

                'put corresponding values
                Dim intCnt As Integer
                ' DeriveParameters puts the stored procedure's @RETURN_VALUE parameter at index 0,
                ' so filling starts at 1, and the 1-based Collection then lines up with the
                ' declared parameters. For a procedure with @A and @B, Parameters holds 3 entries
                ' and intLoop is 2, so ParamValCol items 1 and 2 go to @A and @B. ParamValCol must
                ' hold at least Count - 1 values in declaration order. Extra items are ignored,
                ' and fewer make Collection.Item throw.
                For intCnt = 1 To intLoop
                    cmdSQL.Parameters.Item(intCnt).Value = ParamValCol.Item(intCnt)
                Next

                'execute sp
                If (strType = UdtCnnType.Selection) Then
                    ' The reader keeps cnObj busy until the caller closes it. No other command can
                    ' run on that connection meanwhile unless multiple active result sets are
                    ' enabled. The function declares no return type, so callers get Object: a
                    ' SqlDataReader for Selection and an Integer otherwise.
                    Return cmdSQL.ExecuteReader()
                Else
                    ' ExecuteNonQuery returns the affected row count, or -1 when the procedure
                    ' sets NOCOUNT ON or runs no INSERT, UPDATE or DELETE.
                    Return cmdSQL.ExecuteNonQuery
                End If

            Catch ex As Exception
                Throw
            Finally
                cmdSQL = Nothing
                cbSQL = Nothing
            End Try
        End Function

        '********************************************************************'
        '* FUNCTION: FuncExecuteSP
        '*
        '* PARAMETERS   :   cnObj -  Connection Object
        '*                  SPName - Name of the Stored Procedure
        '*                  ParamValCol - Collection containing the Parameter Values
        '*                  strType - Connection Type of the SP e.g Selection,Insertion etc.
        '*                  objTrans - SqlTransaction object
        '* RETURNS: DataReader if SP Returns Data, otherwise Nothing if Successful
        '**********************************************************************************
        Function FuncExecuteSP(ByRef cnObj As SqlConnection, ByVal SPName As String, ByRef ParamValCol As Collection, ByRef strType As UdtCnnType, ByRef objTrans As SqlTransaction)
            Try
                'creating sqlcommand object with sp name and connection
                cmdSQL = New SqlCommand()
                cmdSQL.CommandType = CommandType.StoredProcedure
                cmdSQL.CommandText = SPName
                cmdSQL.Connection = cnObj
                ' The transaction must be attached before DeriveParameters, because that call runs
                ' its own query on cnObj. A connection with a pending local transaction rejects
                ' any command whose Transaction is not set.
                cmdSQL.Transaction = objTrans
                cmdSQL.CommandTimeout = Me.CommandTimeout

                'getting all parameters
                System.Data.SqlClient.SqlCommandBuilder.DeriveParameters(cmdSQL)
                Dim intLoop As Integer = cmdSQL.Parameters.Count - 1

                'put corresponding values
                Dim intCnt As Integer
                ' Same positional rule as the overload without a transaction: index 0 is
                ' @RETURN_VALUE, so ParamValCol item 1 feeds the first declared parameter.
                For intCnt = 1 To intLoop
                    cmdSQL.Parameters.Item(intCnt).Value = ParamValCol.Item(intCnt)
                Next

                'execute sp
                If (strType = UdtCnnType.Selection) Then
                    Return cmdSQL.ExecuteReader()
                Else
                    Return cmdSQL.ExecuteNonQuery
                End If
            Catch ex As Exception
                Throw
            Finally
                cmdSQL.Dispose()
                If cbSQL IsNot Nothing Then cbSQL.Dispose()
                cmdSQL = Nothing
                cbSQL = Nothing
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncExecuteSP
        '*
        '* PARAMETERS   :   cnObj - Connection Object
        '*                  SPName - Name of the Stored Procedure
        '*                  ParamNameCol - Collection containing the Parameter Names
        '*                  ParamValCol - Collection containing the Parameter Values
        '*                  strType - Connection Type of the SP e.g Selection,Insertion etc.
        '*                  objTrans - SqlTransaction object
        '* RETURNS: DataReader if SP Returns Data, otherwise Nothing if Successful
        '********************************************************************************
        Function FuncExecuteSP(ByRef cnObj As SqlConnection, ByVal SPName As String, ByRef ParamNameCol As Collection, ByRef ParamValCol As Collection, ByRef strType As UdtCnnType, ByRef objTrans As SqlTransaction)
            Try
                'creating sqlcommand object with sp name and connection

                cmdSQL = New SqlCommand()
                cmdSQL.CommandType = CommandType.StoredProcedure
                cmdSQL.CommandText = SPName
                cmdSQL.Connection = cnObj
                cmdSQL.Transaction = objTrans
                cmdSQL.CommandTimeout = Me.CommandTimeout

                Dim intLoop As Integer = ParamNameCol.Count

                Dim intCnt As Integer
                For intCnt = 1 To intLoop
                    ' Parameters are bound by name, so their order need not match the procedure.
                    ' ParamNameCol and ParamValCol are paired by position from 1 to
                    ' ParamNameCol.Count, and ParamValCol needs at least that many items. A value
                    ' of Nothing leaves the parameter unsent, so the procedure's default applies,
                    ' while DBNull.Value sends SQL NULL. The parameter type is inferred from the
                    ' value.
                    ParamSQL = New SqlParameter(CStr(ParamNameCol.Item(intCnt)), ParamValCol.Item(intCnt))
                    cmdSQL.Parameters.Add(ParamSQL)
                Next

                'execute sp
                If (strType = UdtCnnType.Selection) Then
                    Return cmdSQL.ExecuteReader()
                Else
                    Return cmdSQL.ExecuteNonQuery
                End If

            Catch ex As Exception
                Throw
            Finally
                ParamSQL = Nothing
                cmdSQL = Nothing
                cbSQL = Nothing
            End Try
        End Function

        '*******************************************************************************
        '* FUNCTION: FuncExecuteSP
        '*
        '* PARAMETERS   :   cnObj - Connection Object
        '*                  SPName - Name of the Stored Procedure
        '*                  strType - Connection Type of the SP e.g Selection,Insertion etc.
        '* RETURNS: DataReader if SP Returns Data, otherwise Nothing if Successful
        '*****************************************************************************************
        Function FuncExecuteSP(ByRef cnObj As SqlConnection, ByVal SPName As String, ByRef strType As UdtCnnType)
            Try
                ' No parameters are supplied, so the procedure must declare none or give every
                ' parameter a default.
                cmdSQL = New SqlCommand(SPName, cnObj)
                cmdSQL.CommandType = CommandType.StoredProcedure
                cmdSQL.CommandTimeout = Me.CommandTimeout

                'execute sp
                If (strType = UdtCnnType.Selection) Then
                    Return cmdSQL.ExecuteReader
                Else
                    Return cmdSQL.ExecuteNonQuery()
                End If
            Catch ex As Exception
                Throw
            Finally
                cmdSQL = Nothing
            End Try
        End Function

        '**************************************************************
        '* FUNCTION: FuncExecuteSP
        '*
        '* PARAMETERS   :   cnObj - Connection Object
        '*                  SPName - Name of the Stored Procedure
        '*                  strType - Connection Type of the SP e.g Selection,Insertion etc.
        '*                  objTrans - SqlTransatio object
        '* RETURNS: DataReader if SP Returns Data, otherwise Nothing if Successful
        '***********************************************************************************
        Function FuncExecuteSP(ByRef cnObj As SqlConnection, ByVal SPName As String, ByRef strType As UdtCnnType, ByRef objTrans As SqlTransaction)
            Try
                ' No parameters are supplied, so the procedure must declare none or give every
                ' parameter a default.
                cmdSQL = New SqlCommand(SPName, cnObj)
                cmdSQL.Transaction = objTrans
                cmdSQL.CommandTimeout = Me.CommandTimeout
                cmdSQL.CommandType = CommandType.StoredProcedure

                'execute sp
                If (strType = UdtCnnType.Selection) Then
                    Return cmdSQL.ExecuteReader()
                Else
                    Return cmdSQL.ExecuteNonQuery()
                End If
            Catch ex As Exception
                Throw
            Finally
                cmdSQL.Dispose()
                cmdSQL = Nothing
            End Try
        End Function

#End Region

#Region "Execute SP in Database & Return Dataset"

        '***************************************************************************************************
        '* FUNCTION: FuncSPRtnDS
        '*
        '* PARAMETERS   :   cnObj -  Connection Object
        '*                  SPName - Name of  the Stored Procedure
        '*                  ParamValCol - Collection containing the Parameter Values
        '* RETURNS: Dataset containing the data returned by the Sp, if successful
        '************************************************************************************************
        Function FuncSPRtnDS(ByRef cnObj As SqlConnection, ByVal SPName As String, ByVal ParamValCol As Collection) As DataSet
            Try
                objDS = New DataSet

                'creating sqlcommand object with sp name and connection
                cmdSQL = New SqlCommand(SPName, cnObj)

                'getting all parameters
                cmdSQL.CommandType = CommandType.StoredProcedure
                cmdSQL.CommandTimeout = Me.CommandTimeout
                System.Data.SqlClient.SqlCommandBuilder.DeriveParameters(cmdSQL)
                Dim intLoop As Integer = cmdSQL.Parameters.Count - 1

                'put corresponding values
                Dim intCnt As Integer
                ' Same positional rule as FuncExecuteSP: index 0 is @RETURN_VALUE, so ParamValCol
                ' item 1 feeds the first declared parameter.
                For intCnt = 1 To intLoop
                    cmdSQL.Parameters.Item(intCnt).Value = ParamValCol.Item(intCnt)
                Next

                'execute sp
                daSQL = New SqlDataAdapter(cmdSQL)
                daSQL.Fill(objDS)
                Return objDS
            Catch ex As Exception
                Throw
            Finally
                objDS = Nothing
                cmdSQL = Nothing
                cbSQL = Nothing
            End Try
        End Function

        '***************************************************************************************************
        '* FUNCTION: FuncSPRtnDS
        '*
        '* PARAMETERS   :   cnObj - Connection Object
        '*                  SPName - Name of the Stored Procedure
        '*                  ParamValCol - Collection containing the Parameter Values
        '*                  objTrans - SqlTransaction object
        '* RETURNS: DataSet containing the data returned by the Sp, if successful
        '************************************************************************************************
        Function FuncSPRtnDS(ByRef cnObj As SqlConnection, ByVal SPName As String, ByVal ParamValCol As Collection, ByRef objTrans As SqlTransaction) As DataSet
            Try
                objDS = New DataSet
                cmdSQL = New SqlCommand(SPName, cnObj)
                cmdSQL.CommandTimeout = Me.CommandTimeout
                ' This is set before DeriveParameters below, which also executes on cnObj and
                ' needs the pending transaction attached.
                cmdSQL.Transaction = objTrans
                'getting all parameters
                cmdSQL.CommandType = CommandType.StoredProcedure
                System.Data.SqlClient.SqlCommandBuilder.DeriveParameters(cmdSQL)
                Dim intLoop As Integer = cmdSQL.Parameters.Count - 1

                'put corresponding values
                Dim intCnt As Integer
                ' Same positional rule: @RETURN_VALUE sits at index 0 and is never given a value.
                For intCnt = 1 To intLoop
                    cmdSQL.Parameters.Item(intCnt).Value = ParamValCol.Item(intCnt)
                Next

                'execute sp
                daSQL = New SqlDataAdapter(cmdSQL)
                daSQL.Fill(objDS)
                Return objDS
            Catch ex As Exception
                Throw
            Finally
                objDS = Nothing
                cmdSQL = Nothing
                cbSQL = Nothing
            End Try
        End Function

        '********************************************************************************************************************************************
        '* FUNCTION: FuncSPRtnDS
        '*
        '* PARAMETERS   :   cnObj - Connection Object
        '*                  SPName - Name of the Stored Procedure
        '*                  ParamNameCol - Collection containing the Parameter Names
        '*                  ParamValCol - Collection containing the Parameter Values
        '*                  objTrans - SqlTransaction object
        '* RETURNS: DataSet containing the data returned by the Sp, if successful
        '*******************************************************************************************************************************************
        Function FuncSPRtnDS(ByRef cnObj As SqlConnection, ByVal SPName As String, ByRef ParamNameCol As Collection, ByVal ParamValCol As Collection, ByRef objTrans As SqlTransaction) As DataSet
            Try
                'creating sqlcommand object with sp name and connection
                objDS = New DataSet
                cmdSQL = New SqlCommand
                cmdSQL.CommandType = CommandType.StoredProcedure
                cmdSQL.CommandText = SPName
                cmdSQL.Connection = cnObj
                cmdSQL.Transaction = objTrans
                cmdSQL.CommandTimeout = Me.CommandTimeout

                Dim intLoop As Integer = ParamNameCol.Count

                Dim intCnt As Integer
                For intCnt = 1 To intLoop
                    ' Names and values are paired by position and bound to the procedure by name.
                    ' A value of Nothing leaves the parameter unsent, while DBNull.Value sends SQL
                    ' NULL.
                    Dim ParamSQL As New SqlParameter(CStr(ParamNameCol.Item(intCnt)), ParamValCol.Item(intCnt))
                    cmdSQL.Parameters.Add(ParamSQL)
                Next

                'execute sp
                daSQL = New SqlDataAdapter(cmdSQL)
                daSQL.Fill(objDS)
                Return objDS
            Catch ex As Exception
                Throw
            Finally
                objDS = Nothing
                cmdSQL = Nothing
                cbSQL = Nothing
            End Try
        End Function

        '********************************************************************************************
        '* FUNCTION: FuncSPRtnDS
        '*
        '* PARAMETERS   :   cnObj - Connection Object
        '*                  SPName - Name of the Stored Procedure
        '* RETURNS: DataSet containing the data returned by the Sp, if successful
        '********************************************************************************************
        Function FuncSPRtnDS(ByRef cnObj As SqlConnection, ByVal SPName As String) As DataSet
            Try
                objDS = New DataSet
                ' No parameters are supplied, so the procedure must declare none or give every
                ' parameter a default. Fill works here even when cnObj is closed.
                cmdSQL = New SqlCommand(SPName, cnObj)
                cmdSQL.CommandType = CommandType.StoredProcedure
                cmdSQL.CommandTimeout = Me.CommandTimeout
                daSQL = New SqlDataAdapter(cmdSQL)
                daSQL.Fill(objDS)
                Return objDS
            Catch ex As Exception
                Throw
            Finally
                objDS = Nothing
                cmdSQL = Nothing
                cbSQL = Nothing
            End Try
        End Function

        '********************************************************************************************
        '* FUNCTION: FuncSPRtnDS
        '*
        '* PARAMETERS   :   cnObj - Connection Object
        '*                  SPName - Name of the Stored Procedure
        '*                  objTrans - SqlTransaction Object
        '* RETURNS: DataSet containing the data returned by the Sp, if successful
        '********************************************************************************************
        Function FuncSPRtnDS(ByRef cnObj As SqlConnection, ByVal SPName As String, ByRef objTrans As SqlTransaction) As DataSet
            Try
                objDS = New DataSet
                cmdSQL = New SqlCommand(SPName, cnObj)
                ' objTrans must belong to cnObj and must still be pending, or the execution throws
                ' InvalidOperationException.
                cmdSQL.Transaction = objTrans
                cmdSQL.CommandTimeout = Me.CommandTimeout
                cmdSQL.CommandType = CommandType.StoredProcedure
                daSQL = New SqlDataAdapter(cmdSQL)
                daSQL.Fill(objDS)
                Return objDS
            Catch ex As Exception
                Throw
            Finally
                objDS = Nothing
                cmdSQL = Nothing
                cbSQL = Nothing
            End Try
        End Function

        '********************************************************************************************
        '* FUNCTION: FuncSPRtnDS
        '*
        '* PARAMETERS   :   cnObj - Connection Object
        '*                  SPName - Name of the Stored Procedure
        '*                  ParamNameCol - Collection containing the Parameter Names
        '*                  ParamValCol -  Collection containing the Parameter Values
        '* RETURNS: DataSet containing the data returned by the Sp, if successful
        '********************************************************************************************
        Function FuncSPRtnDS(ByRef cnObj As SqlConnection, ByVal SPName As String, ByRef ParamNameCol As Collection, ByVal ParamValCol As Collection) As DataSet
            Try
                'creating sqlcommand object with sp name and connection
                objDS = New DataSet
                cmdSQL = New SqlCommand
                cmdSQL.CommandType = CommandType.StoredProcedure
                cmdSQL.CommandTimeout = Me.CommandTimeout
                cmdSQL.CommandText = SPName
                cmdSQL.Connection = cnObj
                Dim intLoop As Integer = ParamNameCol.Count

                'put corresponding values
                Dim intCnt As Integer
                For intCnt = 1 To intLoop
                    ' This is the same name and value pairing as the transactional overload;
                    ' ParamValCol must have at least ParamNameCol.Count items.
                    Dim ParamSQL As New SqlParameter(CStr(ParamNameCol.Item(intCnt)), ParamValCol.Item(intCnt))
                    cmdSQL.Parameters.Add(ParamSQL)
                Next

                'execute sp
                daSQL = New SqlDataAdapter(cmdSQL)
                daSQL.Fill(objDS)
                Return objDS
            Catch ex As Exception
                Throw
            Finally
                objDS = Nothing
                cmdSQL = Nothing
                cbSQL = Nothing
            End Try
        End Function

        '********************************************************************************************************************************************
        '* FUNCTION: FuncExecuteSP
        '*
        '* PARAMETERS   :   cnObj - Connection Object
        '*                  SPName - Name of the Stored Procedure
        '*                  ParamNameCol -  Collection containing the Parameter Names
        '*                  ParamValCol -  Collection containing the Parameter Values
        '*                  strType - Connection Type of the SP e.g Selection,Insertion etc.
        '* RETURNS: DataReader if SP Returns Data, otherwise Nothing if Successful
        '*******************************************************************************************************************************************
        Function FuncExecuteSP(ByRef cnObj As SqlConnection, ByVal SPName As String, ByRef ParamNameCol As Collection, ByRef ParamValCol As Collection, ByRef strType As UdtCnnType)
            Try
                'creating sqlcommand object with sp name and connection
                cmdSQL = New SqlCommand
                cmdSQL.CommandType = CommandType.StoredProcedure
                cmdSQL.CommandText = SPName
                cmdSQL.Connection = cnObj
                cmdSQL.CommandTimeout = Me.CommandTimeout

                Dim intLoop As Integer = ParamNameCol.Count

                Dim intCnt As Integer
                For intCnt = 1 To intLoop
                    ' Names and values are paired by position from 1, and the type of each
                    ' parameter is inferred from its value.
                    ParamSQL = New SqlParameter(CStr(ParamNameCol.Item(intCnt)), ParamValCol.Item(intCnt))
                    cmdSQL.Parameters.Add(ParamSQL)
                Next

                'execute sp
                If (strType = UdtCnnType.Selection) Then
                    Return cmdSQL.ExecuteReader()
                Else
                    Return cmdSQL.ExecuteNonQuery
                End If

            Catch ex As Exception
                Throw
            Finally
                ParamSQL = Nothing
                cmdSQL = Nothing
                cbSQL = Nothing
            End Try
        End Function

#End Region

#End Region

    End Class
End Namespace
