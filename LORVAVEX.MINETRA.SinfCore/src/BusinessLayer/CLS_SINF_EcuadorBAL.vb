' Declares an empty business-layer class with no members or behavior.
Namespace BusinessLayer
Public Class CLS_SINF_EcuadorBAL

End Class
End Namespace
