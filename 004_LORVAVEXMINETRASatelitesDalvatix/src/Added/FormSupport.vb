' Written from the callers (issue 9): types the eFacturasWinForms screens declare.
Namespace BusinessLayer
    ''' <summary>Declared by xFEC580010 as a field; no member is used.</summary>
    Public Class CLS_Invoices
    End Class
End Namespace

''' <summary>Cache wrapper component that xFEC640110 places on its form for the CFD list report.</summary>
Public Class CachedRpt_Fctrk_CFDsListado
    Inherits System.ComponentModel.Component
End Class
