' Supplies two string keys, NumeroMes and NombreMes, and stores no data.
Namespace EntityObjects
Public Class CLS__MesesInfo
    Public Class FieldNames
        Public Const NumeroMes As String = "NumeroMes"
        Public Const NombreMes As String = "NombreMes"
    End Class
End Class
End Namespace
