' Wraps a second embedded Crystal Reports layout as a typed report class and provides the
' component that creates its instances for the report cache. The report class holds no state of
' its own: every property reads the inherited ReportDefinition or DataDefinition by fixed
' position. Those positions must keep matching the section and parameter order stored in the .rpt.
' The cached companion only reports fixed cache settings and returns a new report on each request.
Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System
Imports System.ComponentModel
Imports System.Drawing

''' <summary>
''' Typed view of a layout with eight nested group levels and three parameters. All data binding and
''' rendering goes through the inherited ReportClass members.
''' </summary>
Public Class cxcAuxiliarDeCuentasMes03
    Inherits ReportClass
    
    Public Sub New()
        MyBase.New
    End Sub
    
    ''' <summary>
    ''' Constant resource name; the setter discards assignments, so the name can only change by
    ''' editing or overriding this getter.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            Return "cxcAuxiliarDeCuentasMes03.rpt"
        End Get
        Set
            'Do nothing
        End Set
    End Property
    
    ''' <summary>
    ''' Always true; assignments are ignored.
    ''' </summary>
    Public Overrides Property NewGenerator() As Boolean
        Get
            Return true
        End Get
        Set
            'Do nothing
        End Set
    End Property
    
    ''' <summary>
    ''' Namespace-qualified form of ResourceName; the two strings must be updated together when the
    ''' layout or namespace is renamed.
    ''' </summary>
    Public Overrides Property FullResourceName() As String
        Get
            Return "LORVAVEX.MINETRA.SinfCore.cxcAuxiliarDeCuentasMes03.rpt"
        End Get
        Set
            'Do nothing
        End Set
    End Property
    
    ''' <summary>
    ''' Sections are fetched by position 0 to 20, 21 in all, with the attributes hiding them from
    ''' the property grid and designer serialization. A layout with fewer or reordered sections
    ''' breaks the match between property names and sections.
    ''' </summary>
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property ReportHeaderSection1() As Section
        Get
            Return Me.ReportDefinition.Sections(0)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property PageHeaderSection1() As Section
        Get
            Return Me.ReportDefinition.Sections(1)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupHeaderSection2() As Section
        Get
            Return Me.ReportDefinition.Sections(2)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupHeaderSection3() As Section
        Get
            Return Me.ReportDefinition.Sections(3)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupHeaderSection4() As Section
        Get
            Return Me.ReportDefinition.Sections(4)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupHeaderSection5() As Section
        Get
            Return Me.ReportDefinition.Sections(5)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupHeaderSection6() As Section
        Get
            Return Me.ReportDefinition.Sections(6)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupHeaderSection7() As Section
        Get
            Return Me.ReportDefinition.Sections(7)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupHeaderSection8() As Section
        Get
            Return Me.ReportDefinition.Sections(8)
        End Get
    End Property
    
    ''' <summary>
    ''' The suffix does not follow the index here either. This header is last among the group
    ''' headers at position 9, after GroupHeaderSection2 to GroupHeaderSection8 at 2 to 8, so it is
    ''' the innermost grouping level.
    ''' </summary>
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupHeaderSection1() As Section
        Get
            Return Me.ReportDefinition.Sections(9)
        End Get
    End Property
    
    ''' <summary>
    ''' The detail section at position 10 separates the eight group headers (2 to 9) from the eight
    ''' group footers (11 to 18).
    ''' </summary>
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property DetailSection1() As Section
        Get
            Return Me.ReportDefinition.Sections(10)
        End Get
    End Property
    
    ''' <summary>
    ''' Footers mirror the headers. The innermost header, GroupHeaderSection1 at 9, closes first
    ''' with this footer at 11, and GroupHeaderSection2 at 2 closes last with GroupFooterSection2 at
    ''' 18.
    ''' </summary>
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupFooterSection1() As Section
        Get
            Return Me.ReportDefinition.Sections(11)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupFooterSection8() As Section
        Get
            Return Me.ReportDefinition.Sections(12)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupFooterSection7() As Section
        Get
            Return Me.ReportDefinition.Sections(13)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupFooterSection6() As Section
        Get
            Return Me.ReportDefinition.Sections(14)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupFooterSection5() As Section
        Get
            Return Me.ReportDefinition.Sections(15)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupFooterSection4() As Section
        Get
            Return Me.ReportDefinition.Sections(16)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupFooterSection3() As Section
        Get
            Return Me.ReportDefinition.Sections(17)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property GroupFooterSection2() As Section
        Get
            Return Me.ReportDefinition.Sections(18)
        End Get
    End Property
    
    ''' <summary>
    ''' The report footer at 19 comes before the page footer at 20, the reverse of the header pair
    ''' at 0 and 1.
    ''' </summary>
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property ReportFooterSection1() As Section
        Get
            Return Me.ReportDefinition.Sections(19)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property PageFooterSection1() As Section
        Get
            Return Me.ReportDefinition.Sections(20)
        End Get
    End Property
    
    ''' <summary>
    ''' Parameters are indexed as MES 0, ANIO 1, CUENTA 2. In the AnioDeptoNivel report ANIO is at
    ''' 0, so code that fills parameters by position cannot be shared between the two reports.
    ''' Setting values by parameter name avoids that dependence.
    ''' </summary>
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Parameter_MES() As IParameterField
        Get
            Return Me.DataDefinition.ParameterFields(0)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Parameter_ANIO() As IParameterField
        Get
            Return Me.DataDefinition.ParameterFields(1)
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Parameter_CUENTA() As IParameterField
        Get
            Return Me.DataDefinition.ParameterFields(2)
        End Get
    End Property
End Class

''' <summary>
''' Cache-facing component for the report above. The toolbox icon comes from a report.bmp resource
''' in the assembly that defines ExportOptions.
''' </summary>
<ToolboxBitmapAttribute(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")>  _
Public Class CachedcxcAuxiliarDeCuentasMes03
    Inherits Component
    Implements ICachedReport
    
    Public Sub New()
        MyBase.New
    End Sub
    
    ''' <summary>
    ''' Always reports the report as cacheable; the setter does nothing.
    ''' </summary>
    Public Overridable Property IsCacheable() As Boolean Implements  _
        ICachedReport.IsCacheable
        <DebuggerNonUserCodeAttribute()>  _
        Get
            Return true
        End Get
        <DebuggerNonUserCodeAttribute()>  _
        Set
            'Do nothing
        End Set
    End Property
    
    ''' <summary>
    ''' Database logon details are not shared between cached instances, and assignments to this
    ''' property are ignored.
    ''' </summary>
    Public Overridable Property ShareDBLogonInfo() As Boolean Implements  _
        ICachedReport.ShareDBLogonInfo
        <DebuggerNonUserCodeAttribute()>  _
        Get
            Return false
        End Get
        <DebuggerNonUserCodeAttribute()>  _
        Set
            'Do nothing
        End Set
    End Property
    
    ''' <summary>
    ''' Returns the library's default cache timeout; the setter discards any value.
    ''' </summary>
    Public Overridable Property CacheTimeOut() As TimeSpan Implements  _
        ICachedReport.CacheTimeOut
        <DebuggerNonUserCodeAttribute()>  _
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        <DebuggerNonUserCodeAttribute()>  _
        Set
            'Do nothing
        End Set
    End Property
    
    ''' <summary>
    ''' Builds a new report on every call and gives it this component's Site, so the report joins
    ''' the same container site.
    ''' </summary>
    <DebuggerNonUserCodeAttribute()>  _
    Public Overridable Function CreateReport() As ReportDocument Implements  _
        ICachedReport.CreateReport
        Dim report As cxcAuxiliarDeCuentasMes03 = New cxcAuxiliarDeCuentasMes03
        report.Site = Me.Site
        Return report
    End Function
    
    ''' <summary>
    ''' The request is not read, and Nothing is returned for every call.
    ''' </summary>
    <DebuggerNonUserCodeAttribute()>  _
    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements  _
        ICachedReport.GetCustomizedCacheKey
        Dim key As String = Nothing
        'The default cache key is produced internally by ReportClass
        'Do nothing in this method if you are satisfied with the default.
        Return key
    End Function
End Class
