' Stand-in: Crystal report classes that the cached-report wrappers (014 Cached*.vb, Global.Designer.vb) create and no copy holds;
' the layout is the .rpt resource of the same name.
Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Each class here names its report layout only through two overridden properties. ResourceName
''' gives the .rpt file name, and FullResourceName gives the same name prefixed with
''' LORVAVEX.MINETRA.SinfCore. Both setters discard the value, so assigning either property leaves
''' the name unchanged. Renaming a report means editing both strings together.
''' </summary>
Public Class cxcAntiguedadDeSaldosDETALLADSnFc18_00
    Inherits ReportClass
    Public Overrides Property ResourceName() As String
        Get
            Return "cxcAntiguedadDeSaldosDETALLADSnFc18_00.rpt"
        End Get
        Set(ByVal value As String)
        End Set
    End Property
    Public Overrides Property FullResourceName() As String
        Get
            Return "LORVAVEX.MINETRA.SinfCore.cxcAntiguedadDeSaldosDETALLADSnFc18_00.rpt"
        End Get
        Set(ByVal value As String)
        End Set
    End Property
End Class

''' <summary>
''' Follows the same pattern: both getters must keep naming the same .rpt file.
''' </summary>
Public Class cxcPolizaXFechaResumen07_00
    Inherits ReportClass
    Public Overrides Property ResourceName() As String
        Get
            Return "cxcPolizaXFechaResumen07_00.rpt"
        End Get
        Set(ByVal value As String)
        End Set
    End Property
    Public Overrides Property FullResourceName() As String
        Get
            Return "LORVAVEX.MINETRA.SinfCore.cxcPolizaXFechaResumen07_00.rpt"
        End Get
        Set(ByVal value As String)
        End Set
    End Property
End Class

Public Class cxcAuxiliarDeCuentasAnio04
    Inherits ReportClass
    Public Overrides Property ResourceName() As String
        Get
            Return "cxcAuxiliarDeCuentasAnio04.rpt"
        End Get
        Set(ByVal value As String)
        End Set
    End Property
    Public Overrides Property FullResourceName() As String
        Get
            Return "LORVAVEX.MINETRA.SinfCore.cxcAuxiliarDeCuentasAnio04.rpt"
        End Get
        Set(ByVal value As String)
        End Set
    End Property
End Class
