' Stand-in for ADODB.Recordset, a COM class that isn't on this machine. XeroCustList's Main only
' creates one and never uses it, so it is empty.
Namespace ADODB
    Public Class Recordset
    End Class
End Namespace
