' Combines a report class bound to the embedded cxpAntiguedadDeSaldosDETALLADO11.rpt layout with a
' cache wrapper that instantiates it. The report class exposes nine sections and three parameters,
' CUENTA, FHACORTE and TIPODRIVER, as read-only properties resolved by fixed position in the
' definition loaded by the base class. The cache wrapper returns constant settings, creating a new
' report on each CreateReport call and giving it the wrapper's Site. Nothing is stored between
' calls.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Public Class cxpAntiguedadDeSaldosDETALLADO11
    Inherits ReportClass

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Layout file name. The getter is constant and the setter ignores input, so every instance
    ''' names the same file.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            Return "cxpAntiguedadDeSaldosDETALLADO11.rpt"
        End Get
        Set(ByVal value As String)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Fixed at True; values assigned here are dropped.
    ''' </summary>
    Public Overrides Property NewGenerator() As Boolean
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
            'Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Full manifest name of the embedded layout that the base class loads. It has to match the
    ''' resource's name, so renaming the .rpt or the root namespace requires the same change here.
    ''' </summary>
    Public Overrides Property FullResourceName() As String
       Get
            Return "LORVAVEX.MINETRA.SinfCore.cxpAntiguedadDeSaldosDETALLADO11.rpt"
         End Get
       Set(ByVal value As String)
          ' Do nothing
       End Set
    End Property

    ''' <summary>
    ''' Sections are fetched by index 0 through 8, matching the order stored in the .rpt. Inserting,
    ''' deleting or moving a section there changes which section each property yields. The
    ''' attributes keep these properties out of the property grid and out of generated designer
    ''' code.
    ''' </summary>
    <Browsable(False),  _
    DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property ReportHeaderSection1() As Section
        Get
            Return Me.ReportDefinition.Sections(0)
        End Get
    End Property

    <Browsable(False),  _
    DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property PageHeaderSection1() As Section
        Get
            Return Me.ReportDefinition.Sections(1)
        End Get
    End Property

    ''' <summary>
    ''' In this layout GroupHeaderSection1 is at index 2 and GroupHeaderSection2 at 3, the opposite
    ''' numbering of the cxc reports, so each index must be checked per report.
    ''' </summary>
    <Browsable(False),  _
    DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupHeaderSection1() As Section
        Get
            Return Me.ReportDefinition.Sections(2)
        End Get
    End Property

    <Browsable(False),  _
    DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupHeaderSection2() As Section
        Get
            Return Me.ReportDefinition.Sections(3)
        End Get
    End Property

    <Browsable(False),  _
    DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property DetailSection1() As Section
        Get
            Return Me.ReportDefinition.Sections(4)
        End Get
    End Property

    ''' <summary>
    ''' GroupFooterSection2 comes first at index 5, then GroupFooterSection1 at index 6.
    ''' </summary>
    <Browsable(False),  _
    DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupFooterSection2() As Section
        Get
            Return Me.ReportDefinition.Sections(5)
        End Get
    End Property

    <Browsable(False),  _
    DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupFooterSection1() As Section
        Get
            Return Me.ReportDefinition.Sections(6)
        End Get
    End Property

    <Browsable(False),  _
    DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property ReportFooterSection1() As Section
        Get
            Return Me.ReportDefinition.Sections(7)
        End Get
    End Property

    <Browsable(False),  _
    DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property PageFooterSection1() As Section
        Get
            Return Me.ReportDefinition.Sections(8)
        End Get
    End Property

    ''' <summary>
    ''' Parameters are positional: CUENTA at 0, FHACORTE at 1 and TIPODRIVER at 2. Reordering or
    ''' removing a parameter in the .rpt changes which field each property returns.
    ''' </summary>
    <Browsable(False),  _
    DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Parameter_CUENTA() As IParameterField
        Get
            Return Me.DataDefinition.ParameterFields(0)
        End Get
    End Property

    <Browsable(False),  _
    DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Parameter_FHACORTE() As IParameterField
        Get
            Return Me.DataDefinition.ParameterFields(1)
        End Get
    End Property

    <Browsable(False),  _
    DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Parameter_TIPODRIVER() As IParameterField
        Get
            Return Me.DataDefinition.ParameterFields(2)
        End Get
    End Property

End Class

''' <summary>
''' ToolboxBitmap takes the designer icon from the report.bmp resource in the assembly that contains
''' ExportOptions.
''' </summary>
<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp")>  _
Public Class CachedcxpAntiguedadDeSaldosDETALLADO11
    Inherits System.ComponentModel.Component
    Implements ICachedReport

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' The cache settings return constants and their setters are empty, so a caller that assigns
    ''' one still reads the constant afterwards.
    ''' </summary>
    Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set (value As Boolean)

        End Set
    End Property

    Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get
        Set (value As Boolean)

        End Set
    End Property

    Public Overridable Property CacheTimeOut() As System.TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set (value As System.TimeSpan)

        End Set
    End Property

    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim rpt As New cxpAntiguedadDeSaldosDETALLADO11

        ' Hands over this wrapper's Site, which is Nothing unless the wrapper has been sited in a
        ' container.
        rpt.Site = Me.Site
        Return rpt
    End Function

    ''' <summary>
    ''' Always Nothing; the RequestContext argument is never inspected.
    ''' </summary>
    Public Overridable Function GetCustomizedCacheKey(request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        Dim key As String = Nothing

        Return key
    End Function
End Class
