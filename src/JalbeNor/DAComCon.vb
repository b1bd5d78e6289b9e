' Opens, tracks and closes one database connection per caller-supplied ID, either SQL Server or
' OLE DB as chosen by propDBType, and runs queries and stored procedures on it through
' SQLComponent or OleDBComponent. The connection, its transaction and two status flags live in
' named thread-local data slots built from the ID, so every public method must be called on the
' same thread that opened the connection. The expected order is: set propDBType, call
' FuncCreateConnection, optionally FuncBeginTransaction, run commands, then FuncCommitTransaction
' or FuncRollbackTransaction, and finally FuncCloseConnection. Each command method checks the
' status slot and passes the open transaction to the component only when one is active. The
' connection string comes from application settings and is decrypted with TripleDESDecode before
' use.
Option Explicit On 

Imports System
Imports System.Configuration
Imports System.Resources
Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web


Namespace JalbeNor
Public Class DAComCon
    ''' <summary>
    ''' These two components run the actual commands; this class only decides which connection and
    ''' transaction to hand them.
    ''' </summary>
    Dim SQLComp As New SQLComponent
    Dim OleDBComp As New OleDBComponent
    ''' <summary>
    ''' Working copies only: each method reloads them from the thread slot, so the slot, not these
    ''' fields, holds the connection for a given ID.
    ''' </summary>
    Dim ObjCon As SqlConnection
    Dim ObjTrn As SqlTransaction

    Dim ObjOLECon As OleDbConnection
    Dim ObjOLETrn As OleDbTransaction
    ''' <summary>
    ''' Default timeout; it reaches SQLComponent only in FuncParamExecuteSP and FuncParamSPRtnDS,
    ''' which copy it across before each call.
    ''' </summary>
    Dim CommandTimeout As Integer = 12000

    ''' <summary>
    ''' Slot names rebuilt from pstrUniqueID at the start of each public method, so they always hold
    ''' the keys of the most recent call.
    ''' </summary>
    Dim LblCon, LblTrn, LblSts, ConSts As String
    Dim objRM As ResourceManager
    Dim Objci As CultureInfo
    Dim strAllowedCulture, strDefaultCulture As String
    Dim strArr As Object
    Dim intCount As Int32
    Dim BlnAllowedCul As Boolean = False
    Public Enum UdtDataAccessType
        SQL
        OLE
    End Enum
    ''' <summary>
    ''' Members equal IsolationLevel values, so FuncBeginTransaction can cast them straight to
    ''' System.Data.IsolationLevel.
    ''' </summary>
    Public Enum UdtTransactionLevel
        WithoutChanges = System.Data.IsolationLevel.ReadUncommitted
        WithChanges = System.Data.IsolationLevel.ReadCommitted
    End Enum
    ''' <summary>
    ''' Never inspected here; it is handed unchanged to the component's FuncExecuteSP.
    ''' </summary>
    Public Enum UdtCnnType
        Selection
        Insertion
        Updation
        Deletion
    End Enum
    Dim p_UdtDAType As UdtDataAccessType
    ''' <summary>
    ''' Every method branches on this value, so it must stay the same from FuncCreateConnection to
    ''' FuncCloseConnection for one ID; a value matching neither branch makes the methods do nothing
    ''' and return their type's default.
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
    ''' Typed Object but backed by an Integer, so the setter converts what it is given: "30" is
    ''' stored as 30, while a non-numeric value throws on assignment.
    ''' </summary>
    Public Property CmdTimeout As Object
        Get
            Return CommandTimeout
        End Get
        Set(ByVal value As Object)

            CommandTimeout = value


        End Set
    End Property

    ''' <summary>
    ''' Opens a connection of the current propDBType and stores it in this thread's slot for
    ''' pstrUniqueID; returns True on success and rethrows any failure.
    ''' </summary>
    Public Function FuncCreateConnection(ByVal pstrUniqueID As String, ByVal pstrCnPurpose As String) As Boolean
        Dim strConString As String
        Try
            Dim strAppRole As String
            Dim strAppRolePwd As String
            ' For an ID of "ABC" the slots are ABC_Con, ABC_Trn, ABC_Sts and ABC_ConSts.
            LblCon = pstrUniqueID + "_Con"
            LblTrn = pstrUniqueID + "_Trn"
            LblSts = pstrUniqueID + "_Sts"
            ConSts = pstrUniqueID + "_ConSts"
            strAppRole = FNReadResource("DB_APPROLE", "en-US", "SYSSECU")
            strAppRolePwd = FNReadResource("DB_APPROLEPWD", "en-US", "SYSSECU")
            strConString = FuncGetConnString()
            If p_UdtDAType = UdtDataAccessType.SQL Then
                ObjCon = New SqlConnection(strConString)
                ObjCon.Open()
                ' GetNamedDataSlot creates the slot on first use; data set here is visible only to
                ' this thread, so another thread with the same ID finds nothing.
                Thread.SetData(Thread.GetNamedDataSlot(LblCon), ObjCon)
                ' Status 0 means no transaction is active and ConSts 0 means open; IsTransaction
                ' and IsClosed both test these slots against "1".
                Thread.SetData(Thread.GetNamedDataSlot(LblSts), 0)
                Thread.SetData(Thread.GetNamedDataSlot(ConSts), 0)
            ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                ObjOLECon = New OleDbConnection(strConString)
                ObjOLECon.Open()
                Thread.SetData(Thread.GetNamedDataSlot(LblCon), ObjOLECon)
                Thread.SetData(Thread.GetNamedDataSlot(LblSts), 0)
                Thread.SetData(Thread.GetNamedDataSlot(ConSts), 0)
            End If
            Return True
        Catch Ex As Exception
            ' The slots are written only after Open succeeds, so a failed open leaves no
            ' connection behind for this ID.
            ObjCon = Nothing
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Picks the encrypted connection string for the current application and returns it decrypted.
    ''' </summary>
    Function FuncGetConnString() As String
        Dim ConString As String
        Dim strDecodedConString As String
        Dim _cryptionPassword As String
        Dim strBankID As String
        ' Reads web application state, so this needs a live HttpContext.Current; outside a web
        ' request it fails before any setting is read.
        strBankID = HttpContext.Current.Application("ApplicationBankID")
        If strBankID Is Nothing Then
            ConString = ConfigurationSettings.AppSettings("ConString")
        Else
            ' A bank ID of "7" selects the setting named "ConString7"; without a bank ID the plain
            ' "ConString" setting is used.
            ConString = ConfigurationSettings.AppSettings("ConString" & strBankID)

        End If

        _cryptionPassword = "<CRYPTION_PASSWORD>"
        ' The stored setting must be Base64 text produced with the same password, or decoding
        ' throws and FuncCreateConnection fails.
        strDecodedConString = TripleDESDecode(ConString, _cryptionPassword)

        Return strDecodedConString
    End Function

    ''' <summary>
    ''' Closes the connection stored for pstrUniqueID and releases its slots; a repeated call
    ''' returns True without doing anything.
    ''' </summary>
    Public Function FuncCloseConnection(ByVal pstrUniqueID As String) As Boolean
        LblCon = pstrUniqueID + "_Con"
        LblTrn = pstrUniqueID + "_Trn"
        LblSts = pstrUniqueID + "_Sts"
        ConSts = pstrUniqueID + "_ConSts"
        Try
            ' ConSts is set to 1 in the Finally below, so a second close for the same ID stops
            ' here.
            If IsClosed(ConSts) Then
                Return True
            Else
                ' The stored SqlConnection or OleDbConnection, as propDBType made it.
                Thread.GetData(Thread.GetNamedDataSlot(LblCon)).Close()
                ' The slot is released without committing; with SqlConnection, closing the
                ' connection rolls back any pending transaction.
                If IsTransaction(LblSts) Then
                    Thread.FreeNamedDataSlot(LblTrn)
                End If
                ' ConSts is deliberately not freed, so the closed flag survives for the IsClosed
                ' check on a later call.
                Thread.FreeNamedDataSlot(LblCon)
                Thread.FreeNamedDataSlot(LblSts)
                Return True
            End If
        Catch Ex As Exception
            Throw
        Finally
            ' Runs even if Close throws, so a failed close still marks the ID as closed and later
            ' closes return True.
            Thread.SetData(Thread.GetNamedDataSlot(ConSts), 1)
            ObjCon = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Starts a transaction on the connection already stored for pstrUniqueID and marks the status
    ''' slot so later commands enlist in it; FuncCreateConnection must have run first on this
    ''' thread.
    ''' </summary>
    Public Function FuncBeginTransaction(ByVal pstrUniqueID As String, ByVal IsolationLvl As UdtTransactionLevel) As Boolean
        Try
            LblCon = pstrUniqueID + "_Con"
            LblTrn = pstrUniqueID + "_Trn"
            LblSts = pstrUniqueID + "_Sts"

            If p_UdtDAType = UdtDataAccessType.SQL Then
                ObjCon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                ' Only the SQL path honours IsolationLvl; WithoutChanges gives ReadUncommitted and
                ' WithChanges gives ReadCommitted.
                ObjTrn = ObjCon.BeginTransaction(CType(IsolationLvl, System.Data.IsolationLevel))
                Thread.SetData(Thread.GetNamedDataSlot(LblCon), ObjCon)
                Thread.SetData(Thread.GetNamedDataSlot(LblTrn), ObjTrn)
                ' The SQL path stores the string "1" and the OLE path the integer 1; IsTransaction
                ' compares the string form, so both read as active.
                Thread.SetData(Thread.GetNamedDataSlot(LblSts), "1")
            ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                ObjOLECon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                ' The OLE DB transaction is started without an isolation level, so IsolationLvl
                ' has no effect here.
                ObjOLETrn = ObjOLECon.BeginTransaction()
                Thread.SetData(Thread.GetNamedDataSlot(LblCon), ObjOLECon)
                Thread.SetData(Thread.GetNamedDataSlot(LblTrn), ObjOLETrn)
                Thread.SetData(Thread.GetNamedDataSlot(LblSts), 1)
            End If

            Return True
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Commits the open transaction for pstrUniqueID and clears the status; with no active
    ''' transaction it returns Nothing, which converts to False.
    ''' </summary>
    Public Function FuncCommitTransaction(ByVal pstrUniqueID As String) As Boolean
        Try
            LblCon = pstrUniqueID + "_Con"
            LblTrn = pstrUniqueID + "_Trn"
            LblSts = pstrUniqueID + "_Sts"

            If Not IsTransaction(LblSts) Then Return Nothing
            If p_UdtDAType = UdtDataAccessType.SQL Then
                ObjTrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                ObjTrn.Commit()
            ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                ObjOLETrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                ObjOLETrn.Commit()
            End If
            ' Only the status is reset; the old transaction object stays in its slot but is
            ' ignored until the next FuncBeginTransaction replaces it.
            Thread.SetData(Thread.GetNamedDataSlot(LblSts), 0)
            Return True
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Mirrors FuncCommitTransaction but rolls back: returns False when no transaction is active,
    ''' otherwise rolls back and resets the status to 0.
    ''' </summary>
    Public Function FuncRollbackTransaction(ByVal pstrUniqueID As String) As Boolean
        Try
            LblCon = pstrUniqueID + "_Con"
            LblTrn = pstrUniqueID + "_Trn"
            LblSts = pstrUniqueID + "_Sts"

            If Not IsTransaction(LblSts) Then Return Nothing
            If p_UdtDAType = UdtDataAccessType.SQL Then
                ObjTrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                ObjTrn.Rollback()
            ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                ObjOLETrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                ObjOLETrn.Rollback()
            End If

            Thread.SetData(Thread.GetNamedDataSlot(LblSts), 0)
            Return True
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs a text statement on the stored connection and returns what FuncAffectedRowCnt returns;
    ''' if propDBType matches neither branch the result is 0.
    ''' </summary>
    Public Function FuncExecuteQry(ByVal pstrUniqueID As String, ByVal strQry As String) As Integer
        Try
            LblCon = pstrUniqueID + "_Con"
            LblTrn = pstrUniqueID + "_Trn"
            LblSts = pstrUniqueID + "_Sts"

            If p_UdtDAType = UdtDataAccessType.SQL Then
                ObjCon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                ' Inside a transaction the command must carry it, so the transaction object is
                ' loaded and passed along.
                If IsTransaction(LblSts) Then
                    ObjTrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return SQLComp.FuncAffectedRowCnt(strQry, ObjCon, ObjTrn)
                Else
                    Return SQLComp.FuncAffectedRowCnt(strQry, ObjCon)
                End If
            ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                ObjOLECon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjOLETrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return OleDBComp.FuncAffectedRowCnt(strQry, ObjOLECon, ObjOLETrn)
                Else
                    Return OleDBComp.FuncAffectedRowCnt(strQry, ObjOLECon)
                End If
            End If
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs a text query on the stored connection and returns the component's DataSet, enlisted in
    ''' the open transaction if there is one.
    ''' </summary>
    Public Function FuncQryRtnDS(ByVal pstrUniqueID As String, ByVal strQry As String) As DataSet
        Try
            LblCon = pstrUniqueID + "_Con"
            LblTrn = pstrUniqueID + "_Trn"
            LblSts = pstrUniqueID + "_Sts"

            If p_UdtDAType = UdtDataAccessType.SQL Then
                ObjCon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjTrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return SQLComp.FuncReturnDataset(strQry, ObjCon, ObjTrn)
                Else
                    Return SQLComp.FuncReturnDataset(strQry, ObjCon)
                End If
            ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                ObjOLECon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjOLETrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return OleDBComp.FuncReturnDataset(strQry, ObjOLECon, ObjOLETrn)
                Else
                    Return OleDBComp.FuncReturnDataset(strQry, ObjOLECon)
                End If
            End If
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs a parameterless stored procedure and returns whatever the component's FuncExecuteSP
    ''' returns, typed as Object.
    ''' </summary>
    Public Function FuncExecuteSP(ByVal pstrUniqueID As String, ByVal DBProc As String, ByVal CmdType As UdtCnnType) As Object
        Try
            LblCon = pstrUniqueID + "_Con"
            LblTrn = pstrUniqueID + "_Trn"
            LblSts = pstrUniqueID + "_Sts"

            If p_UdtDAType = UdtDataAccessType.SQL Then
                ObjCon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjTrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return SQLComp.FuncExecuteSP(ObjCon, DBProc, CmdType, ObjTrn)
                Else
                    Return SQLComp.FuncExecuteSP(ObjCon, DBProc, CmdType)
                End If
            ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                ObjOLECon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjOLETrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return OleDBComp.FuncExecuteSP(ObjOLECon, DBProc, CmdType, ObjOLETrn)
                Else
                    Return OleDBComp.FuncExecuteSP(ObjOLECon, DBProc, CmdType)
                End If
            End If
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same routing as the five-argument FuncExecuteSP, except that on the SQL path it first copies
    ''' CmdTimeout into SQLComponent.
    ''' </summary>
    Public Function FuncParamExecuteSP(ByVal pstrUniqueID As String, ByVal DBProc As String, ByRef ColParamName As Collection, ByRef colParamVal As Collection, ByVal CmdType As UdtCnnType) As Object
        Try
            LblCon = pstrUniqueID + "_Con"
            LblTrn = pstrUniqueID + "_Trn"
            LblSts = pstrUniqueID + "_Sts"

            If p_UdtDAType = UdtDataAccessType.SQL Then
                SQLComp.CmdTimeout = Me.CmdTimeout
                ObjCon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjTrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    ' Both collections are passed ByRef, so the component can write back into
                    ' them, for example output parameter values.
                    Return SQLComp.FuncExecuteSP(ObjCon, DBProc, ColParamName, colParamVal, CmdType, ObjTrn)
                Else
                    Return SQLComp.FuncExecuteSP(ObjCon, DBProc, ColParamName, colParamVal, CmdType)
                End If
            ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                ObjOLECon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjOLETrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    ' The OLE DB path drops ColParamName: values go by position.
                    Return OleDBComp.FuncExecuteSP(ObjOLECon, DBProc, colParamVal, CmdType, ObjOLETrn)
                Else
                    Return OleDBComp.FuncExecuteSP(ObjOLECon, DBProc, colParamVal, CmdType)
                End If
            End If
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same routing as the four-argument FuncSPRtnDS, except that on the SQL path it first copies
    ''' CmdTimeout into SQLComponent.
    ''' </summary>
    Public Function FuncParamSPRtnDS(ByVal pstrUniqueID As String, ByVal DBProc As String, ByRef colParamName As Collection, ByRef colParamVal As Collection) As DataSet
        Try
            LblCon = pstrUniqueID + "_Con"
            LblTrn = pstrUniqueID + "_Trn"
            LblSts = pstrUniqueID + "_Sts"

            If p_UdtDAType = UdtDataAccessType.SQL Then
                SQLComp.CmdTimeout = Me.CmdTimeout
                ObjCon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjTrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return SQLComp.FuncSPRtnDS(ObjCon, DBProc, colParamName, colParamVal, ObjTrn)
                Else
                    Return SQLComp.FuncSPRtnDS(ObjCon, DBProc, colParamName, colParamVal)
                End If
            ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                ObjOLECon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjOLETrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return OleDBComp.FuncSPRtnDS(ObjOLECon, DBProc, colParamVal, ObjOLETrn)
                Else
                    Return OleDBComp.FuncSPRtnDS(ObjOLECon, DBProc, colParamVal)
                End If
            End If
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs a stored procedure with named parameters using whatever timeout SQLComponent already
    ''' holds; FuncParamExecuteSP is the variant that applies CmdTimeout.
    ''' </summary>
    Public Function FuncExecuteSP(ByVal pstrUniqueID As String, ByVal DBProc As String, ByRef ColParamName As Collection, ByRef colParamVal As Collection, ByVal CmdType As UdtCnnType) As Object
        Try
            LblCon = pstrUniqueID + "_Con"
            LblTrn = pstrUniqueID + "_Trn"
            LblSts = pstrUniqueID + "_Sts"

            If p_UdtDAType = UdtDataAccessType.SQL Then
                ObjCon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjTrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return SQLComp.FuncExecuteSP(ObjCon, DBProc, ColParamName, colParamVal, CmdType, ObjTrn)
                Else
                    Return SQLComp.FuncExecuteSP(ObjCon, DBProc, ColParamName, colParamVal, CmdType)
                End If
            ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                ObjOLECon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjOLETrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return OleDBComp.FuncExecuteSP(ObjOLECon, DBProc, colParamVal, CmdType, ObjOLETrn)
                Else
                    Return OleDBComp.FuncExecuteSP(ObjOLECon, DBProc, colParamVal, CmdType)
                End If
            End If
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs a parameterless stored procedure and returns its result as a DataSet, within the open
    ''' transaction if one exists.
    ''' </summary>
    Public Function FuncSPRtnDS(ByVal pstrUniqueID As String, ByVal DBProc As String) As DataSet
        Try
            LblCon = pstrUniqueID + "_Con"
            LblTrn = pstrUniqueID + "_Trn"
            LblSts = pstrUniqueID + "_Sts"

            If p_UdtDAType = UdtDataAccessType.SQL Then
                ObjCon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjTrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return SQLComp.FuncSPRtnDS(ObjCon, DBProc, ObjTrn)
                Else
                    Return SQLComp.FuncSPRtnDS(ObjCon, DBProc)
                End If
            ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                ObjOLECon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjOLETrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return OleDBComp.FuncSPRtnDS(ObjOLECon, DBProc, ObjOLETrn)
                Else
                    Return OleDBComp.FuncSPRtnDS(ObjOLECon, DBProc)
                End If
            End If
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Like FuncParamSPRtnDS but without pushing CmdTimeout; on the OLE path only the values
    ''' collection is used, matched by position.
    ''' </summary>
    Public Function FuncSPRtnDS(ByVal pstrUniqueID As String, ByVal DBProc As String, ByRef colParamName As Collection, ByRef colParamVal As Collection) As DataSet
        Try
            LblCon = pstrUniqueID + "_Con"
            LblTrn = pstrUniqueID + "_Trn"
            LblSts = pstrUniqueID + "_Sts"

            If p_UdtDAType = UdtDataAccessType.SQL Then
                ObjCon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjTrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return SQLComp.FuncSPRtnDS(ObjCon, DBProc, colParamName, colParamVal, ObjTrn)
                Else
                    Return SQLComp.FuncSPRtnDS(ObjCon, DBProc, colParamName, colParamVal)
                End If
            ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                ObjOLECon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjOLETrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return OleDBComp.FuncSPRtnDS(ObjOLECon, DBProc, colParamVal, ObjOLETrn)
                Else
                    Return OleDBComp.FuncSPRtnDS(ObjOLECon, DBProc, colParamVal)
                End If
            End If
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Converts the slot's content to a trimmed upper-case string and compares it with "1", so a
    ''' stored "1" or 1 counts as active while 0 does not.
    ''' </summary>
    Function IsTransaction(ByVal Label As String) As Boolean
        Try
            If Trim(UCase(Thread.GetData(Thread.GetNamedDataSlot(Label)))) = "1" Then
                Return True
            Else
                Return False
            End If
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses the same string comparison on the ConSts slot, which FuncCreateConnection sets to 0 and
    ''' FuncCloseConnection sets to 1.
    ''' </summary>
    Function IsClosed(ByVal Label As String) As Boolean
        Try
            If Trim(UCase(Thread.GetData(Thread.GetNamedDataSlot(Label)))) = "1" Then
                Return True
            Else
                Return False
            End If
        Catch Ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Values go by position, within the caller's open transaction if there is one.
    ''' </summary>
    Public Function FuncSPRtnDS(pstrUniqueID As String, ByVal DBProc As String, ByVal ColParamVal As Collection) As DataSet
        Try
            LblCon = pstrUniqueID + "_Con"
            LblTrn = pstrUniqueID + "_Trn"
            LblSts = pstrUniqueID + "_Sts"

            If p_UdtDAType = UdtDataAccessType.SQL Then
                ObjCon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjTrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return SQLComp.FuncSPRtnDS(ObjCon, DBProc, ColParamVal, ObjTrn)
                End If
                ' Reached only when no transaction is active, because the branch above returns
                ' first.
                Return SQLComp.FuncSPRtnDS(ObjCon, DBProc, ColParamVal)
            ElseIf p_UdtDAType = UdtDataAccessType.OLE Then
                ObjOLECon = Thread.GetData(Thread.GetNamedDataSlot(LblCon))
                If IsTransaction(LblSts) Then
                    ObjOLETrn = Thread.GetData(Thread.GetNamedDataSlot(LblTrn))
                    Return OleDBComp.FuncSPRtnDS(ObjOLECon, DBProc, ColParamVal, ObjOLETrn)
                End If
                Return OleDBComp.FuncSPRtnDS(ObjOLECon, DBProc, ColParamVal)
            End If
        Catch Ex As Exception
            Throw
        End Try
    End Function      

    ''' <summary>
    ''' Reads one string from the embedded resource set under a temporarily switched culture; any
    ''' failure while loading or reading gives Nothing instead of an exception.
    ''' </summary>
    Private Function FNReadResource(ByVal strCode As String, ByVal Strlang As String, ByVal strPurpose As String) As String
        Dim objCS As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        Dim ObjCUI As CultureInfo = System.Threading.Thread.CurrentThread.CurrentUICulture

        Dim strResourceFile As String
        Try
            ' CreateSpecificCulture needs a valid culture name; an invalid one throws, and the
            ' Finally still restores both cultures.
            System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(Strlang)
            ' Set Thread's UI CultureInfo based on passed in language
            System.Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo(Strlang)
            ' Set the local vatiable of culture
            Objci = System.Threading.Thread.CurrentThread.CurrentCulture

            ' Only "SYSSECU" sets the base name; any other purpose leaves it Nothing, the
            ' ResourceManager constructor then throws, and the inner Catch returns Nothing.
            If strPurpose = "SYSSECU" Then
                strResourceFile = "JalbeNorRes"
            End If
            Try
                ' load appropriate resource file for the local variable set above
                objRM = New ResourceManager(strResourceFile, System.Reflection.Assembly.GetExecutingAssembly())
                ' Now, pick the right string according the the resource code
                FNReadResource = objRM.GetString(strCode, Objci)

            Catch ex As Exception
                ' A missing resource file or key therefore gives Nothing, and callers such as
                ' FnGetAdminInfo receive Nothing rather than an error.
                FNReadResource = Nothing
            End Try
        Catch
            Throw
        Finally
            ' set the CultureInfo's back to original settings!
            System.Threading.Thread.CurrentThread.CurrentCulture = objCS
            ' Restoring the caller's cultures in Finally keeps this lookup from changing
            ' formatting for later code on the thread.
            System.Threading.Thread.CurrentThread.CurrentUICulture = ObjCUI
        End Try


    End Function
    ''' <summary>
    ''' Reads the OS_USR and OS_PWD resources and stores them in thread slots with fixed names,
    ''' shared by every ID on this thread.
    ''' </summary>
    Public Function FnLoadAdminInfo()
        Try
            Dim _OSAdminUsr As String
            Dim _OSAdminPwd As String
            _OSAdminUsr = FNReadResource("OS_USR", "en-US", "SYSSECU")
            _OSAdminPwd = FNReadResource("OS_PWD", "en-US", "SYSSECU")
            Thread.SetData(Thread.GetNamedDataSlot("OSAdminId"), _OSAdminUsr)
            Thread.SetData(Thread.GetNamedDataSlot("OSAdminPwd"), _OSAdminPwd)
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the same two resource values through the ByRef arguments, reading them again on each
    ''' call instead of from the slots.
    ''' </summary>
    Public Function FnGetAdminInfo(ByRef UserName As String, ByRef Password As String)
        Try
            UserName = FNReadResource("OS_USR", "en-US", "SYSSECU")
            Password = FNReadResource("OS_PWD", "en-US", "SYSSECU")
        Catch
            Throw
        End Try
    End Function
    Private Function TripleDESEncode(ByVal value As String, ByVal key As String) As String
        Dim des As New TripleDESCryptoServiceProvider
        Dim data() As Byte
        Dim ms As MemoryStream
        Dim cs As CryptoStream

        des.IV = New Byte(7) {}
        Dim pdb As New PasswordDeriveBytes(key, New Byte() {})
        des.Key = pdb.CryptDeriveKey("RC2", "MD5", 128, New Byte(7) {})

        ms = New MemoryStream(value.Length * 2 - 1)
        cs = New CryptoStream(ms, des.CreateEncryptor, CryptoStreamMode.Write)

        Dim dataToEncrypt() As Byte = Encoding.UTF8.GetBytes(value)

        cs.Write(dataToEncrypt, 0, dataToEncrypt.Length)
        cs.FlushFinalBlock()

        ReDim data(CType(ms.Length - 1, Integer))
        ms.Position = 0
        ms.Read(data, 0, ms.Length)
        cs.Close()

        Return Convert.ToBase64String(data)
    End Function

    ''' <summary>
    ''' Reverses a Base64 Triple DES string into UTF-8 text, deriving the key from the password on
    ''' every call.
    ''' </summary>
    Function TripleDESDecode(ByVal value As String, ByVal key As String) As String
        Dim des As New TripleDESCryptoServiceProvider
        des.IV = New Byte(7) {}
        Dim pdb As New PasswordDeriveBytes(key, New Byte() {})
        ' CryptDeriveKey hashes the password with MD5 into a 128-bit key, so the same password
        ' always yields the same key.
        des.Key = pdb.CryptDeriveKey("RC2", "MD5", 128, New Byte(7) {})

        ' Text that is not valid Base64 throws FormatException here, before any decryption.
        Dim buffer As Byte() = Convert.FromBase64String(value)
        Dim ms As New MemoryStream(value.Length)
        Dim cs As New CryptoStream(ms, des.CreateDecryptor, _
           CryptoStreamMode.Write)
        cs.Write(buffer, 0, buffer.Length)
        ' FlushFinalBlock processes the last block and strips its padding, so the stream length
        ' afterwards is the plain text's byte length; a wrong password normally fails here.
        cs.FlushFinalBlock()
        Dim data(CInt(ms.Length - 1)) As Byte
        ms.Position = 0
        ms.Read(data, 0, ms.Length)
        cs.Close()

        ' The bytes are read as UTF-8, so only UTF-8 text encrypted this way comes back unchanged.
        Return Encoding.UTF8.GetString(data)
    End Function
End Class
End Namespace
