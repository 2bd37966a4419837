' Supplies three string keys, TipoDriver, Descripcion and Contenido; the class itself stores no
' data.
Namespace EntityObjects
Public Class CLS__DriverEstadoDeCuentaInfo

    Public Class FieldNames
        Public Const TipoDriver As String = "TipoDriver"
        Public Const Descripcion As String = "Descripcion"
        Public Const Contenido As String = "Contenido"
    End Class
End Class
End Namespace
