' Stand-in for the base class of LORVAVEX.MINETRA.ConsoFramework (not in the repository) that CLS_SINF_EcuadorDAL inherits; it declares nothing.
Namespace Global.LORVAVEX.MINETRA.ConsoFramework
    Public Class CLS_BaseDAL
    End Class
End Namespace
