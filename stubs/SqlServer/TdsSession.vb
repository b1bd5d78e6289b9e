' SQL Server stand-in: one client connection. Reads TDS requests (PRELOGIN, LOGIN7, SQL batch,
' RPC, transaction manager, attention), runs them on its own MariaDB session and writes the TDS
' tokens SqlClient expects. Values always reach MariaDB as parameters.
Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector

Partial Public Class TdsSession
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly BaseDate As New DateTime(1900, 1, 1)
    Private Const TdsPacket As Integer = 4096
    Private ReadOnly stream As NetworkStream
    Private db As MySqlConnection
    Private msOut As MemoryStream
    Private w As BinaryWriter
    Private lngTransaction As Long

    Public Sub New(ByVal client As TcpClient)
        stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim bytType, bytStatus As Byte
                Dim p As Byte() = ReadMessage(bytType, bytStatus)
                If p Is Nothing Then Exit Do
                msOut = New MemoryStream
                w = New BinaryWriter(msOut, Encoding.Unicode)
                ' A pooled connection handed out again asks for a reset: end what it left open.
                If (bytStatus And &H18) <> 0 AndAlso db IsNot Nothing Then Execute("ROLLBACK")
                Dim blnOpen As Boolean = True
                Select Case bytType
                    Case &H12 : PreLogin()
                    Case &H10 : blnOpen = Login(p)
                    Case &H1 : Batch(p)
                    Case &H3 : Rpc(p)
                    Case &HE : TransactionRequest(p)
                    Case &H6 : Done(&HFD, &H20, 0, 0)
                End Select
                Send()
                If Not blnOpen Then Exit Do
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            If db IsNot Nothing Then db.Dispose()
            stream.Dispose()
        End Try
    End Sub

#Region "Packets"

    Private Function ReadExact(ByVal intCount As Integer) As Byte()
        Dim buf(intCount - 1) As Byte
        Dim intRead As Integer
        While intRead < intCount
            Dim n As Integer = stream.Read(buf, intRead, intCount - intRead)
            If n = 0 Then Return Nothing
            intRead += n
        End While
        Return buf
    End Function

    Private Function ReadMessage(ByRef bytType As Byte, ByRef bytStatus As Byte) As Byte()
        Dim msIn As New MemoryStream
        Do
            Dim hdr As Byte() = ReadExact(8)
            If hdr Is Nothing Then Return Nothing
            If msIn.Length = 0 Then bytType = hdr(0) : bytStatus = hdr(1)
            Dim body As Byte() = ReadExact(hdr(2) * 256 + hdr(3) - 8)
            If body Is Nothing Then Return Nothing
            msIn.Write(body, 0, body.Length)
            If (hdr(1) And 1) = 1 Then Return msIn.ToArray()
        Loop
    End Function

    Private Sub Send()
        Dim data As Byte() = msOut.ToArray()
        Dim intPos As Integer
        Dim bytId As Byte = 1
        Do
            Dim intLen As Integer = Math.Min(TdsPacket - 8, data.Length - intPos)
            Dim blnLast As Boolean = intPos + intLen >= data.Length
            Dim hdr As Byte() = {4, CByte(If(blnLast, 1, 0)), CByte((intLen + 8) >> 8), CByte((intLen + 8) And &HFF), 0, 0, bytId, 0}
            stream.Write(hdr, 0, 8)
            stream.Write(data, intPos, intLen)
            intPos += intLen
            bytId = CByte((bytId + 1) And &HFF)
            If blnLast Then Exit Do
        Loop
    End Sub

#End Region

#Region "Tokens"

    Private Sub BVarChar(ByVal s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub Token(ByVal bytToken As Byte, ByVal body As Byte())
        w.Write(bytToken)
        w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    Private Function Body(ByVal fill As Action(Of BinaryWriter)) As Byte()
        Dim ms As New MemoryStream
        fill(New BinaryWriter(ms, Encoding.Unicode))
        Return ms.ToArray()
    End Function

    Private Sub Done(ByVal bytToken As Byte, ByVal intStatus As Integer, ByVal intCmd As Integer, ByVal lngCount As Long)
        w.Write(bytToken)
        w.Write(CUShort(intStatus))
        w.Write(CUShort(intCmd))
        w.Write(CULng(lngCount))
    End Sub

    Private Sub EnvChange(ByVal bytType As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte())
        Token(&HE3, Body(Sub(b)
                             b.Write(bytType)
                             b.Write(CByte(newValue.Length)) : b.Write(newValue)
                             b.Write(CByte(oldValue.Length)) : b.Write(oldValue)
                         End Sub))
    End Sub

    Private Sub EnvChange(ByVal bytType As Byte, ByVal strNew As String, ByVal strOld As String)
        Token(&HE3, Body(Sub(b)
                             b.Write(bytType)
                             b.Write(CByte(strNew.Length)) : b.Write(Encoding.Unicode.GetBytes(strNew))
                             b.Write(CByte(strOld.Length)) : b.Write(Encoding.Unicode.GetBytes(strOld))
                         End Sub))
    End Sub

    ''' <summary>An ERROR token with SQL Server's number for what MariaDB reported.</summary>
    Private Sub ErrorToken(ByVal ex As MySqlException)
        Dim intNumber As Integer
        ' A MariaDB error number not listed here goes to the client unchanged, where SQL Server
        ' would report its own number.
        Select Case ex.Number
            Case 1062, 1586 : intNumber = 2627
            Case 1451, 1452, 1216, 1217 : intNumber = 547
            Case 1146 : intNumber = 208
            Case 1054 : intNumber = 207
            Case 1048, 1364 : intNumber = 515
            Case 1365 : intNumber = 8134
            Case 1045 : intNumber = 18456
            Case 1049, 1044 : intNumber = 4060
            Case Else : intNumber = ex.Number
        End Select
        Token(&HAA, Body(Sub(b)
                             b.Write(intNumber)
                             b.Write(CByte(1))
                             b.Write(CByte(If(intNumber = 18456, 14, 16)))
                             b.Write(CUShort(ex.Message.Length)) : b.Write(Encoding.Unicode.GetBytes(ex.Message))
                             b.Write(CByte(0)) : b.Write(CByte(0))
                             b.Write(1)
                         End Sub))
    End Sub

#End Region

#Region "Login"

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, MARS (off), then the data they point at.
        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                            11, 0, 0, 0, 0, 0, 2, 0, 0})
    End Sub

    Private Shared Function LoginText(ByVal p As Byte(), ByVal intAt As Integer) As String
        Return Encoding.Unicode.GetString(p, BitConverter.ToUInt16(p, intAt), BitConverter.ToUInt16(p, intAt + 2) * 2)
    End Function

    Private Function Login(ByVal p As Byte()) As Boolean
        Dim intPwdAt As Integer = BitConverter.ToUInt16(p, 44)
        Dim pwd(BitConverter.ToUInt16(p, 46) * 2 - 1) As Byte
        For i As Integer = 0 To pwd.Length - 1
            Dim b As Integer = p(intPwdAt + i) Xor &HA5
            pwd(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        Dim strDatabase As String = LoginText(p, 68)
        Dim csb As New MySqlConnectionStringBuilder With {
            .Server = If(Environment.GetEnvironmentVariable("MARIADB_HOST"), "127.0.0.1"),
            .Port = CUInt(If(Environment.GetEnvironmentVariable("MARIADB_PORT"), "3306")),
            .UserID = LoginText(p, 40), .Password = Encoding.Unicode.GetString(pwd),
            .Database = strDatabase, .AllowUserVariables = True, .Pooling = False}
        Try
            db = New MySqlConnection(csb.ConnectionString)
            db.Open()
        Catch ex As MySqlException
            ErrorToken(ex)
            Done(&HFD, 2, 0, 0)
            Return False
        End Try
        EnvChange(1, strDatabase, "master")
        EnvChange(7, Collation, New Byte() {})
        ' The packet size the client asked for is acknowledged, yet Send always splits replies at
        ' TdsPacket bytes, unlike SQL Server, which uses the agreed size.
        EnvChange(4, BitConverter.ToInt32(p, 8).ToString(), "4096")
        Token(&HAD, Body(Sub(b)
                             b.Write(CByte(1))
                             b.Write(New Byte() {&H74, 0, 0, 4})
                             b.Write(CByte(10)) : b.Write(Encoding.Unicode.GetBytes("SQL Server"))
                             b.Write(New Byte() {11, 0, 0, 0})
                         End Sub))
        Done(&HFD, 0, 0, 0)
        Return True
    End Function

#End Region

#Region "Requests"

    Private Sub Batch(ByVal p As Byte())
        Dim intStart As Integer = BitConverter.ToInt32(p, 0)
        RunSql(Encoding.Unicode.GetString(p, intStart, p.Length - intStart), New List(Of MySqlParameter), False)
    End Sub

    Private Sub TransactionRequest(ByVal p As Byte())
        Dim intPos As Integer = BitConverter.ToInt32(p, 0)
        Dim intRequest As Integer = BitConverter.ToUInt16(p, intPos)
        intPos += 2
        Dim descriptor As Byte() = BitConverter.GetBytes(lngTransaction)
        Try
            Select Case intRequest
                Case 5 ' begin, at the requested isolation level
                    ' Level 5, which is snapshot isolation in SQL Server, runs here as REPEATABLE
                    ' READ.
                    Dim strLevel As String = {"", "READ UNCOMMITTED", "READ COMMITTED", "REPEATABLE READ", "SERIALIZABLE", "REPEATABLE READ"}(p(intPos))
                    If strLevel <> "" Then Execute("SET TRANSACTION ISOLATION LEVEL " & strLevel)
                    Execute("START TRANSACTION")
                    lngTransaction += 1
                    EnvChange(8, BitConverter.GetBytes(lngTransaction), New Byte() {})
                Case 7 ' commit
                    Execute("COMMIT")
                    EnvChange(9, New Byte() {}, descriptor)
                Case 8 ' rollback, or rollback to a savepoint when a name is given
                    Dim strName As String = Encoding.Unicode.GetString(p, intPos + 1, p(intPos))
                    If strName = "" Then
                        Execute("ROLLBACK")
                        EnvChange(10, New Byte() {}, descriptor)
                    Else
                        Execute("ROLLBACK TO SAVEPOINT " & Quote(strName))
                    End If
                Case 9 ' save
                    Execute("SAVEPOINT " & Quote(Encoding.Unicode.GetString(p, intPos + 1, p(intPos))))
            End Select
            Done(&HFD, 0, 0, 0)
        Catch ex As MySqlException
            ErrorToken(ex)
            Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    Private Shared Function Quote(ByVal strName As String) As String
        Return "`" & strName.Replace("`", "``") & "`"
    End Function

    Private Sub Execute(ByVal strSql As String)
        Using cmd As New MySqlCommand(strSql, db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs MariaDB SQL and writes each result set, the row counts and the final DONE (DONEPROC
    ''' with a return status for an RPC). SET FMTONLY ON sends column metadata only; SET
    ''' NO_BROWSETABLE ON adds the base table and key information.
    ''' </summary>
    Private Sub RunSql(ByVal strSql As String, ByVal colParams As List(Of MySqlParameter), ByVal blnRpc As Boolean)
        ' FMTONLY is detected anywhere in the text, even inside a string literal, and applies to
        ' this request only. In SQL Server it stays on for the session until it is turned off.
        Dim blnFmtOnly As Boolean = Regex.IsMatch(strSql, "SET\s+FMTONLY\s+ON", RegexOptions.IgnoreCase)
        Dim blnKeyInfo As Boolean = Regex.IsMatch(strSql, "SET\s+NO_BROWSETABLE\s+ON", RegexOptions.IgnoreCase)
        strSql = Brackets(Regex.Replace(strSql, "SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", "", RegexOptions.IgnoreCase))
        Dim bytDone As Byte = CByte(If(blnRpc, &HFF, &HFD))
        Dim intStatus As Integer = 0
        Try
            If strSql.Trim() <> "" Then
                Using cmd As New MySqlCommand(strSql, db)
                    cmd.Parameters.AddRange(colParams.ToArray())
                    Using rdr As MySqlDataReader = cmd.ExecuteReader()
                        Do
                            If rdr.FieldCount > 0 Then Done(bytDone, &H11, &HC1, WriteResult(rdr, blnKeyInfo, Not blnFmtOnly))
                        Loop While rdr.NextResult()
                        ' A single count is sent for the whole command after all result sets,
                        ' whereas SQL Server sends a DONE after each statement.
                        If rdr.RecordsAffected >= 0 Then Done(bytDone, &H11, &HC3, rdr.RecordsAffected)
                    End Using
                End Using
            End If
        Catch ex As MySqlException
            ErrorToken(ex)
            intStatus = 2
        End Try
        If blnRpc Then
            ' The return status is always 0, unlike SQL Server, which returns the procedure's own
            ' return value.
            w.Write(CByte(&H79)) : w.Write(0)
            Done(&HFE, intStatus, 0, 0)
        Else
            Done(&HFD, intStatus, 0, 0)
        End If
    End Sub

    ''' <summary>T-SQL [names] become MariaDB `names`, outside quoted text.</summary>
    Private Shared Function Brackets(ByVal strSql As String) As String
        Dim sb As New StringBuilder
        Dim chQuote As Char = ChrW(0)
        For Each ch As Char In strSql
            If chQuote <> ChrW(0) Then
                If ch = chQuote Then chQuote = ChrW(0)
            ElseIf ch = "'"c OrElse ch = """"c OrElse ch = "`"c Then
                chQuote = ch
            ElseIf ch = "["c OrElse ch = "]"c Then
                ch = "`"c
            End If
            sb.Append(ch)
        Next
        Return sb.ToString()
    End Function

#End Region

#Region "Result sets"

    ''' <summary>COLMETADATA (with TABNAME and COLINFO for key information) and the rows.</summary>
    Private Function WriteResult(ByVal rdr As DbDataReader, ByVal blnKeyInfo As Boolean, ByVal blnRows As Boolean) As Long
        Dim cols As ObjectModel.ReadOnlyCollection(Of DbColumn) = rdr.GetColumnSchema()
        Dim n As Integer = rdr.FieldCount
        Dim kinds(n - 1) As Byte
        Dim lens(n - 1) As Byte
        Dim scales(n - 1) As Integer
        w.Write(CByte(&H81))
        w.Write(CUShort(n))
        For i As Integer = 0 To n - 1
            w.Write(0UI)
            w.Write(CUShort(&H9 Or If(cols(i).IsAutoIncrement = True, &H10, 0)))
            ' MariaDB's BIT comes as an unsigned number; it goes out as SQL Server's bit.
            Dim typ As Type = If(String.Equals(rdr.GetDataTypeName(i), "BIT", StringComparison.OrdinalIgnoreCase), GetType(Boolean), rdr.GetFieldType(i))
            Select Case Type.GetTypeCode(typ)
                Case TypeCode.Boolean : kinds(i) = &H68 : lens(i) = 1
                Case TypeCode.Byte : kinds(i) = &H26 : lens(i) = 1
                Case TypeCode.SByte, TypeCode.Int16 : kinds(i) = &H26 : lens(i) = 2
                Case TypeCode.UInt16, TypeCode.Int32 : kinds(i) = &H26 : lens(i) = 4
                Case TypeCode.UInt32, TypeCode.Int64 : kinds(i) = &H26 : lens(i) = 8
                Case TypeCode.Single : kinds(i) = &H6D : lens(i) = 4
                Case TypeCode.Double : kinds(i) = &H6D : lens(i) = 8
                Case TypeCode.DateTime : kinds(i) = &H6F : lens(i) = 8
                Case TypeCode.Decimal, TypeCode.UInt64 : kinds(i) = &H6A : lens(i) = 17
                    If cols(i).NumericScale.HasValue AndAlso cols(i).NumericScale.Value <= 28 Then scales(i) = cols(i).NumericScale.Value
                ' Strings and every other unlisted type, such as Guid or TimeSpan, are sent as
                ' nvarchar(max) text. SQL Server would send them as their native types.
                Case Else : kinds(i) = CByte(If(typ Is GetType(Byte()), &HA5, &HE7))
            End Select
            w.Write(kinds(i))
            Select Case kinds(i)
                Case &H6A : w.Write(lens(i)) : w.Write(CByte(38)) : w.Write(CByte(scales(i)))
                Case &HA5 : w.Write(&HFFFFUS)
                Case &HE7 : w.Write(&HFFFFUS) : w.Write(Collation)
                Case Else : w.Write(lens(i))
            End Select
            BVarChar(rdr.GetName(i))
        Next
        If blnKeyInfo Then WriteKeyInfo(cols)
        Dim lngRows As Long
        While blnRows AndAlso rdr.Read()
            w.Write(CByte(&HD1))
            For i As Integer = 0 To n - 1
                WriteValue(kinds(i), lens(i), scales(i), If(rdr.IsDBNull(i), Nothing, rdr.GetValue(i)))
            Next
            lngRows += 1
        End While
        Return lngRows
    End Function

    Private Sub WriteKeyInfo(ByVal cols As ObjectModel.ReadOnlyCollection(Of DbColumn))
        Dim tables As New List(Of String)
        For Each col As DbColumn In cols
            If Not String.IsNullOrEmpty(col.BaseTableName) AndAlso Not tables.Contains(col.BaseTableName) Then tables.Add(col.BaseTableName)
        Next
        Token(&HA4, Body(Sub(b)
                             For Each strTable As String In tables
                                 b.Write(CByte(1)) : b.Write(CUShort(strTable.Length)) : b.Write(Encoding.Unicode.GetBytes(strTable))
                             Next
                         End Sub))
        Token(&HA5, Body(Sub(b)
                             For i As Integer = 0 To cols.Count - 1
                                 Dim intTable As Integer = tables.IndexOf(If(cols(i).BaseTableName, "")) + 1
                                 Dim strBase As String = If(cols(i).BaseColumnName, cols(i).ColumnName)
                                 Dim blnRenamed As Boolean = intTable > 0 AndAlso strBase <> cols(i).ColumnName
                                 b.Write(CByte(i + 1)) : b.Write(CByte(intTable))
                                 b.Write(CByte(If(intTable = 0, 4, 0) Or If(cols(i).IsKey = True, 8, 0) Or If(blnRenamed, &H20, 0)))
                                 If blnRenamed Then b.Write(CByte(strBase.Length)) : b.Write(Encoding.Unicode.GetBytes(strBase))
                             Next
                         End Sub))
    End Sub

    Private Sub WriteValue(ByVal bytKind As Byte, ByVal bytLen As Byte, ByVal intScale As Integer, ByVal v As Object)
        If bytKind = &HA5 OrElse bytKind = &HE7 Then
            If v Is Nothing Then w.Write(ULong.MaxValue) : Return
            Dim data As Byte() = If(bytKind = &HA5, CType(v, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture)))
            w.Write(CULng(data.Length))
            If data.Length > 0 Then w.Write(CUInt(data.Length)) : w.Write(data)
            w.Write(0UI)
            Return
        End If
        If v Is Nothing Then w.Write(CByte(0)) : Return
        w.Write(bytLen)
        Select Case bytKind
            Case &H68 : w.Write(CByte(If(CBool(v), 1, 0)))
            Case &H6D : If bytLen = 4 Then w.Write(CSng(v)) Else w.Write(CDbl(v))
            Case &H6F
                Dim d As DateTime = CDate(v)
                w.Write((d.Date - BaseDate).Days)
                w.Write(CUInt(Math.Round(d.TimeOfDay.Ticks / 10000 * 0.3)))
            Case &H6A
                Dim unscaled As BigInteger = New BigInteger(Decimal.Round(CDec(v) * CDec(10 ^ intScale)))
                w.Write(CByte(If(unscaled.Sign < 0, 0, 1)))
                Dim mag(15) As Byte
                Dim raw As Byte() = BigInteger.Abs(unscaled).ToByteArray()
                Array.Copy(raw, mag, Math.Min(raw.Length, 16))
                w.Write(mag)
            Case Else
                Select Case bytLen
                    Case 1 : w.Write(CByte(v))
                    Case 2 : w.Write(CShort(v))
                    Case 4 : w.Write(CInt(v))
                    Case Else : w.Write(CLng(v))
                End Select
        End Select
    End Sub

#End Region

End Class
