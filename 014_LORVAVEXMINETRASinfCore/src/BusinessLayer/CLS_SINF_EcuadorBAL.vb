' Declares the CLS_SINF_EcuadorBAL business class, which has no members. The data, entity and
' eBook namespaces imported here are not used by any code in the class.
Imports LORVAVEX.MINETRA.ConsoFramework
Imports LORVAVEX.MINETRA.ConsoFramework.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports System.IO.Path
Imports LORVAVEX.MINETRA.SINF.ECUADOR
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Namespace BusinessLayer
    Public Class CLS_SINF_EcuadorBAL
    End Class

End Namespace
