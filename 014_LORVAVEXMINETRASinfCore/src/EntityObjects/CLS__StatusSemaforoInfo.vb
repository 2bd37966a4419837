' Holds only two key constants under FieldNames. The outer class has no properties.
Namespace EntityObjects

    Public Class CLS__StatusSemaforoInfo


        Public Class FieldNames

            Public Const StatusCobranza As String = "StatusCobranza"
            Public Const Descripcion As String = "Descripcion"

        End Class


    End Class

End Namespace
