' frmContabilidadElectronicaXML/XML2 import both SinfCore.BusinessLayer and ContaNET's business layer; their
' CLS_ContabilidadElectronicaBAL resolves to SinfCore's class, while the journal-entry reads they call are ContaNET's.
' These hand the two calls on to ContaNET's CLS_ContabilidadElectronicaBAL.
Imports System.Runtime.CompilerServices
Imports ContaNetBAL = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.CLS_ContabilidadElectronicaBAL

Module ContabilidadElectronicaExtensions
    <Extension()>
    Public Function ObtenerFoliosPolizas(ByVal bal As LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_ContabilidadElectronicaBAL, ByVal Mes As Integer, ByVal Anio As Integer) As DataTable
        Return New ContaNetBAL().ObtenerFoliosPolizas(Mes, Anio)
    End Function

    <Extension()>
    Public Function ObtenerPolizas(ByVal bal As LORVAVEX.MINETRA.SinfCore.BusinessLayer.CLS_ContabilidadElectronicaBAL, ByVal Mes As Integer, ByVal Anio As Integer) As DataTable
        Return New ContaNetBAL().ObtenerPolizas(Mes, Anio)
    End Function
End Module
