' Wraps two database back ends behind one facade: each dispatching method checks p_UdtDAType and
' forwards its arguments unchanged to either the SQLComponent or the OleDBComponent instance,
' returning whatever that component returns. Connections, transactions and readers travel as
' untyped Object values that the caller gets from FuncOpenConnection or FuncBeginTrans and later
' hands back to the other methods. The component that receives such an object is picked by the
' current propDBType on every call, so changing the property between calls sends an object made by
' one component to the other. Exceptions from the components are rethrown unchanged, and several
' methods clear the caller's ByRef variables before returning.
Namespace JalbeNor

    ''' <summary>
    ''' Deriving from MarshalByRefObject lets remote callers in another application domain work with
    ''' this instance through a proxy, so propDBType set by such a caller stays on the one shared
    ''' instance and affects that caller's later calls.
    ''' </summary>
    Public Class DataAccess
        Inherits MarshalByRefObject

        ''' <summary>
        ''' Created once per DataAccess and reused by every SQL-routed call, so any state it keeps
        ''' lasts as long as this object does.
        ''' </summary>
        Dim SQLComp As New SQLComponent
        ''' <summary>
        ''' Created alongside SQLComp, so both components exist even though only the one matching
        ''' p_UdtDAType is called.
        ''' </summary>
        Dim OleDBComp As New OleDBComponent
        Dim strActiveUdtCnnType As String
        ''' <summary>
        ''' Left at its default value 0, which is UdtDataAccessType.SQL, so a new DataAccess routes
        ''' to SQLComp until propDBType is assigned OLE.
        ''' </summary>
        Dim p_UdtDAType As UdtDataAccessType

        ''' <summary>
        ''' Plain read and write of p_UdtDAType with no checks; a value other than SQL or OLE,
        ''' assigned through a cast, sends most methods to their Else branch, which returns the
        ''' default of the return type.
        ''' </summary>
        Public Property propDBType() As UdtDataAccessType
            Get
                Return p_UdtDAType
            End Get
            Set(ByVal Value As UdtDataAccessType)
                p_UdtDAType = Value
            End Set
        End Property

        ''' <summary>
        ''' Only these two values are tested by the dispatching methods; for example CType(5,
        ''' UdtDataAccessType) matches neither branch.
        ''' </summary>
        Public Enum UdtDataAccessType
            SQL = 0
            OLE = 1
        End Enum

        ''' <summary>
        ''' Passed through unchanged to the components' FuncExecuteSP; this class never reads it, so
        ''' how each value is handled is up to the component receiving it.
        ''' </summary>
        Public Enum UdtCnnType
            Seletion = 0
            Insertion = 1
            Updation = 2
            Deletion = 3
        End Enum

#Region "Initiating Connection"

        ''' <summary>
        ''' Because cnObj is ByRef, the selected component can assign the connection object it
        ''' creates into the caller's variable, and that variable is what the other methods expect
        ''' as cnObj.
        ''' </summary>
        Public Function FuncOpenConnection(ByVal strConn As String, ByRef cnObj As Object) As Boolean

            Try
                ' The same If/ElseIf test appears in every dispatching method below; adding a
                ' third back end means adding a branch to each of them.
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncOpenConnection(strConn, cnObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncOpenConnection(strConn, cnObj)
                Else
                    ' Exit Function returns the default Boolean False here, so an unrecognised
                    ' back end looks the same as a failed open.
                    Exit Function
                End If
            Catch
                ' A bare Throw rethrows the caught exception with its original stack trace, so
                ' callers see the component's error as if there were no wrapper.
                Throw
            Finally
            End Try

        End Function

#End Region

#Region "Return related Dataset"

        ''' <summary>
        ''' Runs strQry on cnObj through the selected component and returns its DataSet; with an
        ''' unrecognised back end the result is Nothing.
        ''' </summary>
        Public Function FuncReturnDataset(ByVal strQry As String, ByRef cnObj As Object) As DataSet

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncReturnDataset(strQry, cnObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncReturnDataset(strQry, cnObj)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

        ''' <summary>
        ''' Same as the two-argument overload but also hands objTrans to the component, so the query
        ''' can run inside a transaction started with FuncBeginTrans on the same connection.
        ''' </summary>
        Public Function FuncReturnDataset(ByVal strQry As String, ByRef cnObj As Object, ByRef objTrans As Object) As DataSet

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncReturnDataset(strQry, cnObj, objTrans)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncReturnDataset(strQry, cnObj, objTrans)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function


#End Region

#Region "Return related DataTable"

        ''' <summary>
        ''' Returns a single DataTable instead of a DataSet; which table is chosen when the query
        ''' yields several is decided by the component.
        ''' </summary>
        Public Function FuncReturnDataTbl(ByVal strQry As String, ByRef cnObj As Object) As DataTable

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncReturnDataTbl(strQry, cnObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncReturnDataTbl(strQry, cnObj)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

        ''' <summary>
        ''' Transactional form of FuncReturnDataTbl; objTrans should come from FuncBeginTrans called
        ''' while the same back end was selected.
        ''' </summary>
        Public Function FuncReturnDataTbl(ByVal strQry As String, ByRef cnObj As Object, ByRef objTrans As Object) As DataTable

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncReturnDataTbl(strQry, cnObj, objTrans)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncReturnDataTbl(strQry, cnObj, objTrans)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function
#End Region

#Region "Return related collection"

        ''' <summary>
        ''' Returns an array of Collection objects built by the component from the query's rows;
        ''' Nothing when neither back end matches.
        ''' </summary>
        Public Function FuncReturnDataColl(ByVal strQry As String, ByRef cnObj As Object) As Collection()
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncReturnDataColl(strQry, cnObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncReturnDataColl(strQry, cnObj)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Transactional variant of FuncReturnDataColl; the extra objTrans argument is the only
        ''' difference.
        ''' </summary>
        Public Function FuncReturnDataColl(ByVal strQry As String, ByRef cnObj As Object, ByRef objTrans As Object) As Collection()
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncReturnDataColl(strQry, cnObj, objTrans)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncReturnDataColl(strQry, cnObj, objTrans)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try
        End Function


#End Region

#Region "Return XML File"

        ''' <summary>
        ''' Passes strSourceFile to the component together with the query; the Boolean result comes
        ''' straight from the component, and False is also returned for an unrecognised back end.
        ''' </summary>
        Public Function FuncReturnXMLFile(ByVal strqry As String, ByRef cnObj As Object, ByVal strSourceFile As String) As Boolean

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncReturnXMLFile(strqry, cnObj, strSourceFile)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncReturnXMLFile(strqry, cnObj, strSourceFile)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

#End Region

#Region "Affected Row Count"

        ''' <summary>
        ''' The Integer result is whatever the component reports for strQry; an unrecognised back
        ''' end gives 0, which cannot be told apart from a statement that touched no rows.
        ''' </summary>
        Public Function FuncAffectedRowCnt(ByVal strQry As String, ByRef cnObj As Object) As Integer

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncAffectedRowCnt(strQry, cnObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncAffectedRowCnt(strQry, cnObj)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

        'Overloaded for transaction
        Public Function FuncAffectedRowCnt(ByVal strQry As String, ByRef cnObj As Object, ByRef trObj As Object) As Integer

            ' Identical routing to the overload above, with trObj forwarded so the statement can
            ' take part in a transaction begun through FuncBeginTrans.
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncAffectedRowCnt(strQry, cnObj, trObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncAffectedRowCnt(strQry, cnObj, trObj)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

#End Region

#Region "Get Record Count"

        ''' <summary>
        ''' The count is taken before the Finally block runs, so the return value is already fixed
        ''' when dsObj is cleared.
        ''' </summary>
        Public Function FuncGetRecordCount(ByRef dsObj As DataSet, ByVal strTableName As String) As Integer
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncGetRecordCount(dsObj, strTableName)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncGetRecordCount(dsObj, strTableName)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
                ' dsObj is ByRef, so this sets the caller's own variable to Nothing on success and
                ' on exception alike; a caller that still needs the DataSet must keep another
                ' reference to it.
                dsObj = Nothing
            End Try
        End Function

        ''' <summary>
        ''' cnObj is not passed on and only gives this overload a different signature; a String
        ''' second argument selects the strTableName overload instead, while a connection object
        ''' selects this one.
        ''' </summary>
        Public Function FuncGetRecordCount(ByRef dsObj As DataSet, ByRef cnObj As Object) As Integer
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    ' The one-argument component overload is used here, so the table the count
                    ' comes from is chosen inside the component, not by a name from the caller.
                    Return SQLComp.FuncGetRecordCount(dsObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncGetRecordCount(dsObj)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
                dsObj = Nothing
            End Try
        End Function


        ''' <summary>
        ''' After the count is returned, the caller's DataTable variable is set to Nothing by the
        ''' Finally block, in the same way as the DataSet overloads.
        ''' </summary>
        Public Function FuncGetRecordCount(ByRef dtObj As DataTable) As Integer

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncGetRecordCount(dtObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncGetRecordCount(dtObj)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
                dtObj = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Meant for a data reader typed as Object; a reader cannot convert to String, so overload
        ''' resolution picks this signature over the strqry one, and cnObj is again not forwarded.
        ''' </summary>
        Public Function FuncGetRecordCount(ByRef drObj As Object, ByRef cnObj As Object) As Integer

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncGetRecordCount(drObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncGetRecordCount(drObj)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
                ' Close is a late-bound call because drObj is typed Object; it runs after the
                ' count is computed, so the reader is finished once this returns.
                drObj.close()
                ' Clears the caller's reader variable, so the same reader cannot be passed to
                ' FuncRecordExists or counted a second time.
                drObj = Nothing
            End Try

        End Function
        'FOR TRANSACTION

        Public Function FuncGetRecordCount(ByVal strqry As String, ByRef cnObj As Object) As Integer

            ' Here the component receives the query text and the connection and produces the count
            ' itself, so nothing the caller passes is cleared afterwards.
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncGetRecordCount(strqry, cnObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncGetRecordCount(strqry, cnObj)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

        ''' <summary>
        ''' Transactional form of the query-based count; unlike the DataSet, DataTable and reader
        ''' overloads, it leaves every argument as it was.
        ''' </summary>
        Public Function FuncGetRecordCount(ByVal strqry As String, ByRef cnObj As Object, ByRef objTrans As Object) As Integer

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncGetRecordCount(strqry, cnObj, objTrans)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncGetRecordCount(strqry, cnObj, objTrans)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function
#End Region

#Region "Check Whether Record Exists"

        ''' <summary>
        ''' Routes a reader to the component's FuncRecordExists and, like the reader count, closes
        ''' and clears it in Finally, so it is used up by this one check.
        ''' </summary>
        Public Function FuncRecordExists(ByRef drObj As Object, ByRef cnObj As Object) As Boolean
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncRecordExists(drObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncRecordExists(drObj)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
                ' Runs whether the component returned or threw, so the reader is closed in both
                ' cases before the exception reaches the caller.
                drObj.close()
                drObj = Nothing
            End Try

        End Function

        ''' <summary>
        ''' The caller's DataTable variable is Nothing after this call; only the Boolean answer
        ''' comes back.
        ''' </summary>
        Public Function FuncRecordExists(ByRef dtObj As DataTable) As Boolean

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncRecordExists(dtObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncRecordExists(dtObj)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
                dtObj = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Picks the table by strTableName inside the component; dsObj is cleared afterwards just
        ''' like in the matching FuncGetRecordCount overload.
        ''' </summary>
        Public Function FuncRecordExists(ByRef dsObj As DataSet, ByVal strTableName As String) As Boolean
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncRecordExists(dsObj, strTableName)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncRecordExists(dsObj, strTableName)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
                dsObj = Nothing
            End Try
        End Function
        ''' <summary>
        ''' As with FuncGetRecordCount, cnObj only separates this signature from the strTableName
        ''' one and is not forwarded to the component.
        ''' </summary>
        Public Function FuncRecordExists(ByRef dsObj As DataSet, ByRef cnObj As Object) As Boolean
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncRecordExists(dsObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncRecordExists(dsObj)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
                dsObj = Nothing
            End Try
        End Function


        'For Transaction

        Public Function FuncRecordExists(ByVal strQry As String, ByRef cnObj As Object) As Boolean

            ' The query is run by the component on cnObj, and neither argument is cleared here, so
            ' the connection stays usable for later calls.
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncRecordExists(strQry, cnObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncRecordExists(strQry, cnObj)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

        ''' <summary>
        ''' Transactional form of the query-based existence check; objTrans is passed through
        ''' unchanged.
        ''' </summary>
        Public Function FuncRecordExists(ByVal strQry As String, ByRef cnObj As Object, ByRef objTrans As Object) As Boolean

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncRecordExists(strQry, cnObj, objTrans)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncRecordExists(strQry, cnObj, objTrans)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

#End Region

#Region "Update XML File"

        ''' <summary>
        ''' Hands the DataSet and file name to the component, then clears the caller's dsObj in
        ''' Finally; the Boolean result is the component's.
        ''' </summary>
        Public Function FuncUpdInXMLFile(ByRef dsObj As DataSet, ByVal strFileName As String) As Boolean

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncUpdInXMLFile(dsObj, strFileName)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncUpdInXMLFile(dsObj, strFileName)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
                dsObj = Nothing
            End Try

        End Function
        ''' <summary>
        ''' DataTable variant of FuncUpdInXMLFile; the caller's dtObj is Nothing after the call
        ''' returns or throws.
        ''' </summary>
        Public Function FuncUpdInXMLFile(ByRef dtObj As DataTable, ByVal strSourceFile As String) As Boolean

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncUpdInXMLFile(dtObj, strSourceFile)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncUpdInXMLFile(dtObj, strSourceFile)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
                dtObj = Nothing
            End Try

        End Function

#End Region

#Region "Updating Database From XML"

        ''' <summary>
        ''' Passes the file path and connection to the component, which decides how the file's
        ''' contents reach the database; this wrapper only routes and rethrows.
        ''' </summary>
        Public Function FuncUpdXMLInDB(ByVal strSourceFile As String, ByRef cnObj As Object) As Boolean
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncUpdXMLInDB(strSourceFile, cnObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncUpdXMLInDB(strSourceFile, cnObj)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

#End Region

#Region "Declaring Transactions"

        ''' <summary>
        ''' The returned Object is the transaction handle that the objTrans and trObj overloads
        ''' elsewhere expect. With no Else branch, an unrecognised back end falls out of the If and
        ''' the function returns Nothing.
        ''' </summary>
        Public Function FuncBeginTrans(ByRef cnObj As Object) As Object

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncBeginTrans(cnObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncBeginTrans(cnObj)
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

        ''' <summary>
        ''' The isolation level is forwarded unchanged to the chosen component; it is declared ByRef
        ''' although this wrapper never assigns it.
        ''' </summary>
        Public Function FuncBeginTrans(ByRef cnObj As Object, ByRef strIsolationlevel As System.Data.IsolationLevel) As Object

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncBeginTrans(cnObj, strIsolationlevel)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncBeginTrans(cnObj, strIsolationlevel)
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

#End Region

#Region "Commit Transactions"

        ''' <summary>
        ''' The component's result is not returned, so this function always returns Nothing and a
        ''' failed commit shows up only as a rethrown exception.
        ''' </summary>
        Public Function FuncCommitTrans(ByRef trObj As Object) As Object

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    SQLComp.FuncCommitTrans(trObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    OleDBComp.FuncCommitTrans(trObj)
                End If
            Catch
                Throw
            Finally
                ' The caller's transaction variable is cleared even when the commit throws, so a
                ' caller wanting to roll back after a failed commit must keep its own reference.
                trObj = Nothing
            End Try

        End Function

#End Region

#Region "RollBack Transactions"

        ''' <summary>
        ''' Like FuncCommitTrans, it discards the component's result and returns Nothing, then
        ''' clears trObj in Finally.
        ''' </summary>
        Public Function FuncRollBackTrans(ByRef trObj As Object) As Object
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    SQLComp.FuncRollBackTrans(trObj)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    OleDBComp.FuncRollBackTrans(trObj)
                End If
            Catch
                Throw
            Finally
                trObj = Nothing
            End Try

        End Function
        ''' <summary>
        ''' strTransName reaches only SQLComp; on the OLE path the one-argument rollback is called,
        ''' so the name has no effect there.
        ''' </summary>
        Public Function FuncRollBackTrans(ByRef trObj As Object, ByVal strTransName As String) As Object
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    SQLComp.FuncRollBackTrans(trObj, strTransName)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    ' The transaction name is not passed on this branch, which gives the same call
                    ' as the one-argument FuncRollBackTrans overload.
                    OleDBComp.FuncRollBackTrans(trObj)
                End If
            Catch
                Throw
            Finally
                trObj = Nothing
            End Try

        End Function
#End Region

#Region "Fill dataset From the xml file"

        ''' <summary>
        ''' Loads a DataSet from the XML file through the selected component; no connection is
        ''' involved, yet the back end still decides which component reads the file.
        ''' </summary>
        Public Function FuncFillDataset(ByVal strXMLFile As String) As DataSet
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncFillDataset(strXMLFile)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncFillDataset(strXMLFile)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

        ''' <summary>
        ''' Converts an ADODB Recordset into a DataSet tagged with StrTableName, and only the OLE
        ''' component is asked to do it.
        ''' </summary>
        Public Function FuncFillDataset(ByRef rs As ADODB.Recordset, ByVal StrTableName As String) As DataSet

            Try
                ' With the back end set to SQL this test fails, the Else branch runs, and the
                ' function returns Nothing without touching rs.
                If p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncFillDataset(rs, StrTableName)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function
#End Region

#Region "Retrieve Parameters of the Function"

        ''' <summary>
        ''' Returns the Collection of parameters that the component reports for DBProcName on cnObj,
        ''' which can then be filled in and handed to FuncExecuteSP as colParamVal.
        ''' </summary>
        Public Function FuncGetParameters(ByRef cnObj As Object, ByVal DBProcName As String) As Collection

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncGetParameters(cnObj, DBProcName)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncGetParameters(cnObj, DBProcName)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

#End Region

#Region "Execute the Stored Procedures"

        ''' <summary>
        ''' Forwards the procedure name, parameter collection and UdtCnnType value to the component;
        ''' the Object it returns is passed back as is, so its type depends on the component and the
        ''' value of strType.
        ''' </summary>
        Public Function FuncExecuteSP(ByRef cnObj As Object, ByVal DBProc As String, ByRef colParamVal As Collection, ByRef strType As UdtCnnType) As Object

            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncExecuteSP(cnObj, DBProc, colParamVal, strType)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncExecuteSP(cnObj, DBProc, colParamVal, strType)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

        ''' <summary>
        ''' Same as the four-argument FuncExecuteSP plus objTrans, so the procedure can run in a
        ''' transaction begun with FuncBeginTrans.
        ''' </summary>
        Public Function FuncExecuteSP(ByRef cnObj As Object, ByVal DBProc As String, ByRef colParamVal As Collection, ByRef strType As UdtCnnType, ByRef objTrans As Object) As Object
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncExecuteSP(cnObj, DBProc, colParamVal, strType, objTrans)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncExecuteSP(cnObj, DBProc, colParamVal, strType, objTrans)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

        ''' <summary>
        ''' For procedures called without a parameter collection; only the connection, name and
        ''' strType reach the component.
        ''' </summary>
        Public Function FuncExecuteSP(ByRef cnObj As Object, ByVal DBProc As String, ByRef strType As UdtCnnType) As Object
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncExecuteSP(cnObj, DBProc, strType)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncExecuteSP(cnObj, DBProc, strType)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function
        ''' <summary>
        ''' Parameterless procedure call inside a transaction; returns Nothing if the back end
        ''' matches neither branch.
        ''' </summary>
        Public Function FuncExecuteSP(ByRef cnObj As Object, ByVal DBProc As String, ByRef strType As UdtCnnType, ByRef objTrans As Object) As Object
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncExecuteSP(cnObj, DBProc, strType, objTrans)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncExecuteSP(cnObj, DBProc, strType, objTrans)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function
#End Region

#Region "Stored Procedures Returing DataSet"

        ''' <summary>
        ''' Runs DBProc with colParamVal and returns its results as a DataSet.
        ''' </summary>
        Public Function FuncSPRtnDS(ByRef cnObj As Object, ByVal DBProc As String, ByRef colParamVal As Collection) As DataSet
            ' colParamVal is ByRef, so the component receives the caller's own Collection and any
            ' change it makes to it is seen by the caller.
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncSPRtnDS(cnObj, DBProc, colParamVal)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncSPRtnDS(cnObj, DBProc, colParamVal)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

        ''' <summary>
        ''' Transactional form of FuncSPRtnDS with parameters; objTrans must belong to the
        ''' connection passed as cnObj.
        ''' </summary>
        Public Function FuncSPRtnDS(ByRef cnObj As Object, ByVal DBProc As String, ByRef colParamVal As Collection, ByRef objTrans As Object) As DataSet
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncSPRtnDS(cnObj, DBProc, colParamVal, objTrans)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncSPRtnDS(cnObj, DBProc, colParamVal, objTrans)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function

        ''' <summary>
        ''' Runs DBProc without parameters and returns the component's DataSet, or Nothing when
        ''' neither back end is selected.
        ''' </summary>
        Public Function FuncSPRtnDS(ByRef cnObj As Object, ByVal DBProc As String) As DataSet
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncSPRtnDS(cnObj, DBProc)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncSPRtnDS(cnObj, DBProc)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function
        ''' <summary>
        ''' Parameterless procedure returning a DataSet inside the transaction objTrans; routing and
        ''' error handling match the other overloads.
        ''' </summary>
        Public Function FuncSPRtnDS(ByRef cnObj As Object, ByVal DBProc As String, ByRef objTrans As Object) As DataSet
            Try
                If p_UdtDAType = UdtDataAccessType.SQL Then
                    Return SQLComp.FuncSPRtnDS(cnObj, DBProc, objTrans)
                ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                    Return OleDBComp.FuncSPRtnDS(cnObj, DBProc, objTrans)
                Else
                    Exit Function
                End If
            Catch
                Throw
            Finally
            End Try

        End Function
#End Region

        Public Shared Function FNSRN()

        End Function

    End Class

End Namespace
