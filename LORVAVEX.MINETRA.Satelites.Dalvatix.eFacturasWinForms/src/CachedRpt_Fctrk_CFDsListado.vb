' Stand-in for the Crystal cache host of Rpt_Fctrk_CFDsListado (no copy in the repository): xFEC640110's designer
' only creates it as a component.
Public Class CachedRpt_Fctrk_CFDsListado
    Inherits System.ComponentModel.Component
End Class
