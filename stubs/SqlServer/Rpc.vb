' SQL Server stand-in: RPC requests. sp_executesql (parameterized text), the parameter lookup that
' DeriveParameters makes, and stored procedures by name, run as a MariaDB CALL with the RPC's
' parameters matched by name to the procedure's parameters in their declared order.
Imports System.Data
Imports System.IO
Imports System.Text
Imports MySqlConnector

Partial Public Class TdsSession

    Private Sub Rpc(ByVal p As Byte())
        Dim intPos As Integer = BitConverter.ToInt32(p, 0)
        Dim intNameLen As Integer = BitConverter.ToUInt16(p, intPos)
        Dim strProc As String
        If intNameLen = &HFFFF Then
            ' Only procedure id 10 gets a name here. Any other id leaves an empty name and falls
            ' through to the CALL branch, whereas SQL Server would run the special procedure that
            ' id selects.
            strProc = If(BitConverter.ToUInt16(p, intPos + 2) = 10, "sp_executesql", "")
            intPos += 4
        Else
            strProc = Encoding.Unicode.GetString(p, intPos + 2, intNameLen * 2)
            intPos += 2 + intNameLen * 2
        End If
        intPos += 2
        Dim colParams As New List(Of MySqlParameter)
        While intPos < p.Length AndAlso p(intPos) <> &HFF AndAlso p(intPos) <> &H80
            Dim strName As String = Encoding.Unicode.GetString(p, intPos + 1, p(intPos) * 2)
            intPos += 1 + p(intPos) * 2
            colParams.Add(New MySqlParameter(strName, ReadValue(p, intPos)))
        End While
        strProc = strProc.Split("."c).Last().Trim("["c, "]"c)
        If strProc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            ' The first parameter is the statement text and the second is skipped. The rest are
            ' bound by name to text that runs as MariaDB SQL, not T-SQL.
            RunSql(CStr(colParams(0).Value), colParams.Skip(2).ToList(), True)
        ElseIf strProc.StartsWith("sp_procedure_params", StringComparison.OrdinalIgnoreCase) Then
            ProcedureParams(CStr(colParams.First(Function(x) x.ParameterName = "@procedure_name").Value))
        Else
            Dim colCall As New List(Of MySqlParameter)
            Dim tblParams As DataTable = ProcParameters(strProc)
            If tblParams IsNot Nothing Then
                For Each row As DataRow In tblParams.Rows
                    Dim strName As String = CStr(row("PARAMETER_NAME"))
                    ' A procedure parameter the RPC did not send is called with NULL, and an RPC
                    ' parameter matching no procedure parameter is dropped. SQL Server reports an
                    ' error in both cases.
                    Dim prm As MySqlParameter = colParams.FirstOrDefault(Function(x) String.Equals(x.ParameterName.TrimStart("@"c), strName, StringComparison.OrdinalIgnoreCase))
                    colCall.Add(New MySqlParameter("@" & strName, If(prm Is Nothing, DBNull.Value, prm.Value)))
                Next
            End If
            ' No output parameter values are written back after the call, unlike SQL Server, which
            ' returns them to the client.
            RunSql("CALL " & Quote(strProc) & "(" & String.Join(", ", colCall.Select(Function(x) x.ParameterName)) & ")", colCall, True)
        End If
    End Sub

    ''' <summary>The procedure's parameters, in declared order; Nothing when there is no such procedure.</summary>
    Private Function ProcParameters(ByVal strProc As String) As DataTable
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA = DATABASE() AND ROUTINE_NAME = @name AND ROUTINE_TYPE = 'PROCEDURE'", db)
            cmd.Parameters.AddWithValue("@name", strProc)
            If CLng(cmd.ExecuteScalar()) = 0 Then Return Nothing
        End Using
        Dim tbl As New DataTable
        Using cmd As New MySqlCommand("SELECT PARAMETER_NAME, PARAMETER_MODE, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, NUMERIC_PRECISION, NUMERIC_SCALE FROM information_schema.PARAMETERS " &
                                      "WHERE SPECIFIC_SCHEMA = DATABASE() AND SPECIFIC_NAME = @name AND ROUTINE_TYPE = 'PROCEDURE' ORDER BY ORDINAL_POSITION", db)
            cmd.Parameters.AddWithValue("@name", strProc)
            Using rdr As MySqlDataReader = cmd.ExecuteReader()
                tbl.Load(rdr)
            End Using
        End Using
        Return tbl
    End Function

    ''' <summary>The rows of sp_procedure_params_100_managed: @RETURN_VALUE, then each parameter.</summary>
    Private Sub ProcedureParams(ByVal strProc As String)
        Dim tbl As New DataTable
        For Each strCol As String In {"PARAMETER_NAME", "TYPE_NAME", "XML_CATALOGNAME", "XML_SCHEMANAME", "XML_SCHEMACOLLECTIONNAME"}
            tbl.Columns.Add(strCol, GetType(String))
        Next
        For Each strCol As String In {"PARAMETER_TYPE", "MANAGED_DATA_TYPE", "NUMERIC_PRECISION", "NUMERIC_SCALE"}
            tbl.Columns.Add(strCol, GetType(Short))
        Next
        tbl.Columns.Add("CHARACTER_MAXIMUM_LENGTH", GetType(Integer))
        tbl.Columns.Add("SS_DATETIME_PRECISION", GetType(Integer))
        Dim tblParams As DataTable = ProcParameters(strProc)
        If tblParams IsNot Nothing Then
            Dim rowReturn As DataRow = tbl.Rows.Add("@RETURN_VALUE", "int")
            rowReturn("PARAMETER_TYPE") = 4S
            rowReturn("MANAGED_DATA_TYPE") = CShort(SqlDbType.Int)
            For Each prm As DataRow In tblParams.Rows
                Dim row As DataRow = tbl.Rows.Add("@" & CStr(prm("PARAMETER_NAME")), prm("DATA_TYPE"))
                row("PARAMETER_TYPE") = CShort(Array.IndexOf({"IN", "INOUT", "OUT"}, CStr(prm("PARAMETER_MODE"))) + 1)
                Dim typ As SqlDbType
                Select Case CStr(prm("DATA_TYPE")).ToLowerInvariant()
                    Case "bigint" : typ = SqlDbType.BigInt
                    Case "int", "integer", "mediumint" : typ = SqlDbType.Int
                    Case "smallint", "tinyint", "year" : typ = SqlDbType.SmallInt
                    Case "bit" : typ = SqlDbType.Bit
                    Case "decimal", "numeric" : typ = SqlDbType.Decimal
                    Case "float", "double", "real" : typ = SqlDbType.Float
                    Case "date" : typ = SqlDbType.Date
                    Case "datetime", "timestamp" : typ = SqlDbType.DateTime
                    Case "binary", "varbinary", "tinyblob", "blob", "mediumblob", "longblob" : typ = SqlDbType.VarBinary
                    Case Else : typ = SqlDbType.NVarChar
                End Select
                row("MANAGED_DATA_TYPE") = CShort(typ)
                ' Longer than nvarchar(4000) is sent as 0, which the client reads as (max).
                If Not IsDBNull(prm("CHARACTER_MAXIMUM_LENGTH")) Then row("CHARACTER_MAXIMUM_LENGTH") = CInt(Math.Min(Convert.ToInt64(prm("CHARACTER_MAXIMUM_LENGTH")), 4001) Mod 4001)
                If Not IsDBNull(prm("NUMERIC_PRECISION")) Then row("NUMERIC_PRECISION") = Convert.ToInt16(prm("NUMERIC_PRECISION"))
                If Not IsDBNull(prm("NUMERIC_SCALE")) Then row("NUMERIC_SCALE") = Convert.ToInt16(prm("NUMERIC_SCALE"))
            Next
        End If
        Using rdr As New DataTableReader(tbl)
            Done(&HFF, &H11, &HC1, WriteResult(rdr, False, True))
        End Using
        w.Write(CByte(&H79)) : w.Write(0)
        Done(&HFE, 0, 0, 0)
    End Sub

    ''' <summary>Reads one RPC parameter's status, TYPE_INFO and value.</summary>
    Private Shared Function ReadValue(ByVal p As Byte(), ByRef intPos As Integer) As Object
        Dim bytType As Byte = p(intPos + 1)
        intPos += 2
        Select Case bytType
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                Dim intLen As Integer = p(intPos + 1)
                Dim at As Integer = intPos + 2
                intPos = at + intLen
                If intLen = 0 Then Return DBNull.Value
                Select Case bytType
                    Case &H68 : Return p(at) <> 0
                    Case &H24 : Return New Guid(p.Skip(at).Take(16).ToArray())
                    Case &H6D : Return If(intLen = 4, CDbl(BitConverter.ToSingle(p, at)), BitConverter.ToDouble(p, at))
                    Case &H6E : Return If(intLen = 4, BitConverter.ToInt32(p, at), (CLng(BitConverter.ToInt32(p, at)) << 32) Or BitConverter.ToUInt32(p, at + 4)) / 10000D
                    Case &H6F
                        If intLen = 4 Then Return BaseDate.AddDays(BitConverter.ToUInt16(p, at)).AddMinutes(BitConverter.ToUInt16(p, at + 2))
                        Return BaseDate.AddDays(BitConverter.ToInt32(p, at)).AddTicks(CLng(Math.Round(BitConverter.ToUInt32(p, at + 4) / 0.3 * 10000)))
                    Case Else
                        Select Case intLen
                            Case 1 : Return p(at)
                            Case 2 : Return BitConverter.ToInt16(p, at)
                            Case 4 : Return BitConverter.ToInt32(p, at)
                            Case Else : Return BitConverter.ToInt64(p, at)
                        End Select
                End Select
            Case &H6A, &H6C
                Dim bytScale As Byte = p(intPos + 2)
                Dim intLen As Integer = p(intPos + 3)
                Dim at As Integer = intPos + 4
                intPos = at + intLen
                If intLen = 0 Then Return DBNull.Value
                Dim mag(11) As Byte
                Array.Copy(p, at + 1, mag, 0, Math.Min(12, intLen - 1))
                Return New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), p(at) = 0, bytScale)
            Case &H28, &H29, &H2A, &H2B
                Dim bytScale As Byte = 0
                If bytType <> &H28 Then bytScale = p(intPos) : intPos += 1
                Dim intLen As Integer = p(intPos)
                Dim at As Integer = intPos + 1
                intPos = at + intLen
                If intLen = 0 Then Return DBNull.Value
                Dim intTimeLen As Integer = If(bytType = &H28, 0, If(bytType = &H29, intLen, intLen - If(bytType = &H2A, 3, 5)))
                Dim lngUnits As Long
                For i As Integer = intTimeLen - 1 To 0 Step -1
                    lngUnits = (lngUnits << 8) Or p(at + i)
                Next
                Dim tsTime As TimeSpan = TimeSpan.FromTicks(CLng(lngUnits * 10 ^ (7 - bytScale)))
                If bytType = &H29 Then Return tsTime
                Dim intDays As Integer = p(at + intTimeLen) Or (CInt(p(at + intTimeLen + 1)) << 8) Or (CInt(p(at + intTimeLen + 2)) << 16)
                Return New DateTime(1, 1, 1).AddDays(intDays).Add(tsTime)
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD
                Dim intMax As Integer = BitConverter.ToUInt16(p, intPos)
                intPos += If(bytType = &HA5 OrElse bytType = &HAD, 2, 7)
                Dim data As Byte()
                If intMax = &HFFFF Then
                    intPos += 8
                    If BitConverter.ToUInt64(p, intPos - 8) = ULong.MaxValue Then Return DBNull.Value
                    Dim ms As New MemoryStream
                    Do
                        Dim intChunk As Integer = BitConverter.ToInt32(p, intPos)
                        intPos += 4
                        If intChunk = 0 Then Exit Do
                        ms.Write(p, intPos, intChunk)
                        intPos += intChunk
                    Loop
                    data = ms.ToArray()
                Else
                    Dim intLen As Integer = BitConverter.ToUInt16(p, intPos)
                    intPos += 2
                    If intLen = &HFFFF Then Return DBNull.Value
                    data = p.Skip(intPos).Take(intLen).ToArray()
                    intPos += intLen
                End If
                Select Case bytType
                    Case &HE7, &HEF : Return Encoding.Unicode.GetString(data)
                    Case &HA7, &HAF : Return Encoding.Latin1.GetString(data)
                    Case Else : Return data
                End Select
            Case Else
                ' Any type not handled above ends the whole session, through the general catch in
                ' Run, whereas SQL Server accepts these parameter types.
                Throw New NotSupportedException("RPC parameter type 0x" & bytType.ToString("X2"))
        End Select
    End Function

End Class
