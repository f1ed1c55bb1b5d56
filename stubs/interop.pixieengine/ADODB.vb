' Stand-ins for ADO's Recordset and the scripting runtime's Dictionary, which can't be had here.
' The library only declares and hands on these types; no member of them is called.
Namespace ADODB
    Public Class Recordset
    End Class
End Namespace

Namespace Scripting
    Public Class Dictionary
    End Class
End Namespace
