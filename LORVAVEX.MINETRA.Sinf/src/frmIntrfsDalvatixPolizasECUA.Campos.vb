' Fields that frmIntrfsDalvatixPolizasECUA's parts use and none of them declares (declared as in its
' sibling SOLDENIA): the operation types and the CxC policy configuration.
Partial Class frmIntrfsDalvatixPolizasECUA
    Private dtTiposOperacion As DataTable
    Private PolicyConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_PolicyConfigInfo
    Private cxc_PolicyConfigBAL As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_PolizaBAL
End Class
