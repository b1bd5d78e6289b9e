' Turns a SqlException into one message string for display by walking its error collection in
' index order and mapping each known SQL Server error number to fixed text. Some cases append to
' the text built so far, while others replace it, so the order of errors in the collection decides
' what survives.
Imports System.Data.SqlClient
Namespace TTErrorHandler

    Public Class SQLException
    
        Public Function ADONETErrors(ByRef pErrors As System.Data.SqlClient.SqlException, ByVal pSource As String, _
                                 Optional ByVal pAction As String = "", _
                                 Optional ByVal pUserId As String = "") As String
            Dim rtnSTR As String
            Try
                Dim strErrDesc As String
                Dim lngErrNo As Integer
                ' Each pass either appends or overwrites rtnSTR. For example, errors 515 then 2627
                ' return only "Entered Record is already found" plus a carriage return, because
                ' 2627 assigns rather than appends.
                For i As Integer = 0 To pErrors.Errors.Count - 1
                    strErrDesc = pErrors.Errors(i).Message
                    lngErrNo = pErrors.Errors(i).Number
                    Select Case lngErrNo
                        Case 201
                            rtnSTR = rtnSTR & "Procedure expects parameter value, which was not supplied"
                        Case 3621
                            ' When 3621 is one of several errors, the text collected so far is
                            ' cleared, and later errors then build the message. When 3621 is the
                            ' only error, the result is "Unknown error generated". Case 266 below
                            ' behaves the same way.
                            If pErrors.Errors.Count > 1 Then
                                rtnSTR = ""
                            Else
                                rtnSTR = rtnSTR & "Unknown error generated"
                            End If

                        Case 515
                            rtnSTR = rtnSTR & "Cannot insert null values"
                        Case 266
                            If pErrors.Errors.Count > 1 Then
                                rtnSTR = ""
                            Else
                                rtnSTR = rtnSTR & "Unknown error generated"
                            End If
                        Case 2601 'UnqueKey violation duplicate entries
                            rtnSTR = "Entered Record is already found" & Chr(13)
                        Case 2627 'UnqueKey violation duplicate entries
                            rtnSTR = "Entered Record is already found" & Chr(13)
                        Case 547
                            rtnSTR = rtnSTR & "Cannot Delete, it has reference"
                        Case 17
                            rtnSTR = rtnSTR & "SQL Server does not exist. Enter a valid SQL Server Name." & Chr(13)
                        Case 207
                            rtnSTR = "Invalid Column Name" & Chr(13)
                        Case 208
                            rtnSTR = "Invalid Table Name" & Chr(13)
                        Case 18456
                            rtnSTR = rtnSTR & "Database/ User / Password may be incorrect. " & vbCrLf & vbCrLf
                            rtnSTR = rtnSTR & "Veryfy the Database/ User / Password and continue." & Chr(13)
                        Case 4060
                            rtnSTR = rtnSTR & "Database may be incorrect. " & vbCrLf & vbCrLf
                            rtnSTR = rtnSTR & "Veryfy the Database and continue." & Chr(13)

                        ' For numbers in this range, the server's own message text is passed
                        ' through unchanged, so custom messages raised by the database reach the
                        ' caller as written.
                        Case 50000 To 50100
                            rtnSTR = rtnSTR & strErrDesc
                        Case 8134
                            rtnSTR = rtnSTR & "Error value cannot be calculated: Divide by Zero Error!" & Chr(13)
                        ' Any number not listed discards everything collected from earlier errors.
                        Case Else
                            rtnSTR = "Unknown Error"
                    End Select
                Next
                ' If the collection is empty, the loop never runs, so rtnSTR is still Nothing and
                ' the function returns Nothing.
                ADONETErrors = rtnSTR
            Catch ex As SystemException
            End Try

        End Function
    End Class
End Namespace
