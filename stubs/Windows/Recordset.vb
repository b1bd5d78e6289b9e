' Stand-in for ADO's Recordset (ADODB, a COM library that is not served here).
Namespace ADODB
    Public Class Recordset
    End Class
End Namespace
