Imports LORVAVEX.MINETRA.ConsoFramework
Imports LORVAVEX.MINETRA.ConsoFramework.EntityObjects

''' <summary>
''' Capa de acceso a datos específica para DocumentosSinf
''' </summary>
Namespace DataLayer

    ''' <summary>
    ''' Declares no members of its own, so all data access comes from CLS_BaseDAL.
    ''' </summary>
    Public Class CLS_SINF_EcuadorDAL
        Inherits CLS_BaseDAL

    End Class
End Namespace
