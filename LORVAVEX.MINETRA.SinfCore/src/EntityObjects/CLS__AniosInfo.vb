' Supplies one string key, NumeroAnio, with no properties or instance data.
Namespace EntityObjects
Public Class CLS__AniosInfo
    Public Class FieldNames
        Public Const NumeroAnio As String = "NumeroAnio"
    End Class
End Class
End Namespace
