Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LORVAVEX.MINETRA.SinfCore.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property _3_polizascontablesarchivoejemplo1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("_3_polizascontablesarchivoejemplo1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Beverages() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Beverages", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property BtnNotasFactura() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BtnNotasFactura", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property BtnSendByEmail() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BtnSendByEmail", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Building() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Building", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Cabinet_2_Check() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Cabinet_2_Check", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Caja_Diseño_CxC() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Caja_Diseño_CxC", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Caja_Diseño_CxP() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Caja_Diseño_CxP", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Cash_Check() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Cash_Check", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Clipboard() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Clipboard", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Clipboard_Add() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Clipboard_Add", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Clipboard_Check() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Clipboard_Check", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Clipboard_Edit_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Clipboard_Edit_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Clipboard_History() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Clipboard_History", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Clipboard_Restricted() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Clipboard_Restricted", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Clipboard_Search() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Clipboard_Search", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Clipboard_Search1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Clipboard_Search1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property CN_02() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CN_02", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property CxC2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CxC2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosDETALLAD_SnFc17() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosDETALLAD_SnFc17", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosDETALLAD_SnFc171() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosDETALLAD_SnFc171", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosDETALLAD11_57() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosDETALLAD11_57", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosDETALLAD11_58_R() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosDETALLAD11_58_R", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosDETALLAD12_00() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosDETALLAD12_00", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosDETALLAD12_02() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosDETALLAD12_02", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosDETALLADSnFc17_79() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosDETALLADSnFc17_79", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosDETALLADSnFc17_80_R() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosDETALLADSnFc17_80_R", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosDETALLADSnFc18_00() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosDETALLADSnFc18_00", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosDETALLADSnFc18_02() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosDETALLADSnFc18_02", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosDETALLADSnFc18_04() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosDETALLADSnFc18_04", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosRESUMIDO19() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosRESUMIDO19", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosRESUMIDO19_25() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosRESUMIDO19_25", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosRESUMIDO19_27_R() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosRESUMIDO19_27_R", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAntiguedadDeSaldosRESUMIDO191() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAntiguedadDeSaldosRESUMIDO191", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasAnio02() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasAnio02", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasAnio03() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasAnio03", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasAnio031() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasAnio031", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasAnio04() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasAnio04", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasAnio041() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasAnio041", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasAnio06_78() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasAnio06_78", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasAnio06_79() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasAnio06_79", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasAnio06_80() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasAnio06_80", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasAnio07_00() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasAnio07_00", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasAnio07_08() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasAnio07_08", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasAnioDepto06_24() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasAnioDepto06_24", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasAnioDeptoNivel() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasAnioDeptoNivel", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasMes02() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasMes02", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasMes03() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasMes03", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasMes031() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasMes031", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasMes04() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasMes04", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasMes041() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasMes041", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasMes06_86() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasMes06_86", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasMes06_87() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasMes06_87", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasMes06_88() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasMes06_88", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasMes06_89() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasMes06_89", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasMes07_00() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasMes07_00", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasMes07_01() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasMes07_01", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasMes07_05() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasMes07_05", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasMesDepto06_65() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasMesDepto06_65", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcAuxiliarDeCuentasMesDeptoNivel() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcAuxiliarDeCuentasMesDeptoNivel", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaDeComprobacion03() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaDeComprobacion03", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaDeComprobación08() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaDeComprobación08", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaDeComprobación081() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaDeComprobación081", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaDeComprobación09() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaDeComprobación09", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaDeComprobación10() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaDeComprobación10", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaDeComprobación101() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaDeComprobación101", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaDeComprobación12_2() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaDeComprobación12_2", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaDeComprobación12_3() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaDeComprobación12_3", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaDeComprobación12_4() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaDeComprobación12_4", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaDeComprobación12_5() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaDeComprobación12_5", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaDeComprobación14() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaDeComprobación14", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaDeComprobación6() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaDeComprobación6", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaDeComprobación7() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaDeComprobación7", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaDeComprobacionAnual01() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaDeComprobacionAnual01", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaResumen() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaResumen", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaResumen01() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaResumen01", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcBalanzaResumen011() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcBalanzaResumen011", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcEstadoDeCuentaDETALLADO_08_00() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcEstadoDeCuentaDETALLADO_08_00", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcEstadoDeCuentaDETALLADO_08_02() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcEstadoDeCuentaDETALLADO_08_02", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcEstadoDeCuentaDETALLADO7() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcEstadoDeCuentaDETALLADO7", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcEstadoDeCuentaDETALLADO71() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcEstadoDeCuentaDETALLADO71", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcEstadoDeCuentaDETALLADO8() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcEstadoDeCuentaDETALLADO8", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcEstadoDeCuentaDETALLADOSnFctCero09_00() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcEstadoDeCuentaDETALLADOSnFctCero09_00", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcEstadoDeCuentaDETALLADOSnFctCero09_02() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcEstadoDeCuentaDETALLADOSnFctCero09_02", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcEstadoDeCuentaDETALLADOSnFctCero09_03() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcEstadoDeCuentaDETALLADOSnFctCero09_03", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcEstadoDeCuentaDETALLADOSnFctCero8() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcEstadoDeCuentaDETALLADOSnFctCero8", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcEstadoDeCuentaDETALLADOSnFctCero81() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcEstadoDeCuentaDETALLADOSnFctCero81", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizaDiaria00() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizaDiaria00", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizaDiariaResumen() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizaDiariaResumen", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizasxFecha03() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizasxFecha03", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizasxFecha04() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizasxFecha04", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizasxFecha041() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizasxFecha041", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizasxFecha05() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizasxFecha05", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizasxFecha051() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizasxFecha051", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizasxFecha06() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizasxFecha06", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizasxFecha061() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizasxFecha061", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizasxFecha07() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizasxFecha07", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizasxFecha07_6() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizasxFecha07_6", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizasxFecha071() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizasxFecha071", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizasxFecha08_00() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizasxFecha08_00", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizasxFecha08_01() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizasxFecha08_01", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizasxFecha08_15CB() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizasxFecha08_15CB", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizaXFechaResumen03() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizaXFechaResumen03", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizaXFechaResumen04() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizaXFechaResumen04", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizaXFechaResumen041() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizaXFechaResumen041", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizaXFechaResumen06() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizaXFechaResumen06", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizaXFechaResumen061() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizaXFechaResumen061", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizaXFechaResumen07_00() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizaXFechaResumen07_00", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizaXFechaResumenDepto06() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizaXFechaResumenDepto06", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizaXFechaResumenDepto061() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizaXFechaResumenDepto061", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxcPolizaXFechaResumenDepto07_00() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxcPolizaXFechaResumenDepto07_00", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property CxP2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CxP2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLAD_SnFc15() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLAD_SnFc15", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLAD_SnFc151() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLAD_SnFc151", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLAD_SnFc17() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLAD_SnFc17", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLAD_SnFc17_10() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLAD_SnFc17_10", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLAD_SnFc17_11() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLAD_SnFc17_11", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLAD_SnFc17_12_R() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLAD_SnFc17_12_R", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLAD_SnFc17_20() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLAD_SnFc17_20", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLAD_SnFc17_21() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLAD_SnFc17_21", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLAD_SnFc171() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLAD_SnFc171", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLADO11() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLADO11", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLADO11_4() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLADO11_4", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLADO11_5() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLADO11_5", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLADO11_6_R() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLADO11_6_R", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLADO111() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLADO111", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLADO9() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLADO9", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosDETALLADO91() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosDETALLADO91", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosRESUMIDO13() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosRESUMIDO13", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosRESUMIDO131() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosRESUMIDO131", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosRESUMIDO16() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosRESUMIDO16", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosRESUMIDO16_37() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosRESUMIDO16_37", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosRESUMIDO16_38() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosRESUMIDO16_38", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosRESUMIDO16_39_R() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosRESUMIDO16_39_R", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpAntiguedadDeSaldosRESUMIDO161() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpAntiguedadDeSaldosRESUMIDO161", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpChequePoliza2() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpChequePoliza2", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpChequePoliza3() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpChequePoliza3", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpChequePoliza4() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpChequePoliza4", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpChequePoliza5() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpChequePoliza5", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpChequePoliza5_02() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpChequePoliza5_02", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpEstadoDeCuentaDETALLADO5() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpEstadoDeCuentaDETALLADO5", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpEstadoDeCuentaDETALLADO51() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpEstadoDeCuentaDETALLADO51", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpEstadoDeCuentaDETALLADO6() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpEstadoDeCuentaDETALLADO6", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpEstadoDeCuentaDETALLADO61() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpEstadoDeCuentaDETALLADO61", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpEstadoDeCuentaDETALLADOSnFctCero5() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpEstadoDeCuentaDETALLADOSnFctCero5", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpEstadoDeCuentaDETALLADOSnFctCero51() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpEstadoDeCuentaDETALLADOSnFctCero51", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpEstadoDeCuentaDETALLADOSnFctCero7() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpEstadoDeCuentaDETALLADOSnFctCero7", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpEstadoDeCuentaDETALLADOSnFctCero71() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpEstadoDeCuentaDETALLADOSnFctCero71", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpReporteDIOT() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpReporteDIOT", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpReporteDIOT00() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpReporteDIOT00", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpReporteDIOT001() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpReporteDIOT001", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpRpteDoctosPago() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpRpteDoctosPago", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpRpteDoctosPago1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpRpteDoctosPago1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpRpteDoctosPago2() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpRpteDoctosPago2", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property cxpRpteDoctosPago21() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("cxpRpteDoctosPago21", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Data_3_Information_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Data_3_Information_1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Data_3_List_4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Data_3_List_4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Data_3_Table_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Data_3_Table_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Document_2_Information_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Document_2_Information_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Documents_Favorite() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Documents_Favorite", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property draw_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("draw_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property File_Documents_Check() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("File_Documents_Check", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property File_Documents_New() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("File_Documents_New", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property File_Documents_Search() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("File_Documents_Search", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property File_Sharing() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("File_Sharing", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property fnt_CXP_Iva_DeFactura() As String
            Get
                Return ResourceManager.GetString("fnt_CXP_Iva_DeFactura", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property fnt_CXP_RFCProveedor() As String
            Get
                Return ResourceManager.GetString("fnt_CXP_RFCProveedor", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property fnt_CXP_SaldoIva_DeFactura() As String
            Get
                Return ResourceManager.GetString("fnt_CXP_SaldoIva_DeFactura", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property fnt_CXP_SaldoXFactura() As String
            Get
                Return ResourceManager.GetString("fnt_CXP_SaldoXFactura", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property fnt_CXP_TOTAL_DEFACTURA() As String
            Get
                Return ResourceManager.GetString("fnt_CXP_TOTAL_DEFACTURA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property fnt_DiasDeCreditoCxCFactura() As String
            Get
                Return ResourceManager.GetString("fnt_DiasDeCreditoCxCFactura", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property usp_RPT_CXCBALANZADECOMPROBACION() As String
            Get
                Return ResourceManager.GetString("usp_RPT_CXCBALANZADECOMPROBACION", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property fnt_SaldoInicial_CveCtaContable_ESALDO() As String
            Get
                Return ResourceManager.GetString("fnt_SaldoInicial_CveCtaContable_ESALDO", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FNT_SEMAFOROCLIENTECXCFACTURA() As String
            Get
                Return ResourceManager.GetString("FNT_SEMAFOROCLIENTECXCFACTURA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FNT_SEMAFOROFECHACXCFACTURA() As String
            Get
                Return ResourceManager.GetString("FNT_SEMAFOROFECHACXCFACTURA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FNT_SEMAFOROIDCLIENTECXCFACTURA() As String
            Get
                Return ResourceManager.GetString("FNT_SEMAFOROIDCLIENTECXCFACTURA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FNT_SEMAFOROIDPOLIZA() As String
            Get
                Return ResourceManager.GetString("FNT_SEMAFOROIDPOLIZA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FNT_SEMAFOROIDPREFACTURACXCFACTURA() As String
            Get
                Return ResourceManager.GetString("FNT_SEMAFOROIDPREFACTURACXCFACTURA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FNT_SEMAFORORFCCXCFACTURA() As String
            Get
                Return ResourceManager.GetString("FNT_SEMAFORORFCCXCFACTURA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property fnt_SemaforoSaldoCxCFactura() As String
            Get
                Return ResourceManager.GetString("fnt_SemaforoSaldoCxCFactura", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FNT_SEMAFOROSERIEPOLIZA() As String
            Get
                Return ResourceManager.GetString("FNT_SEMAFOROSERIEPOLIZA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FNT_SEMAFOROSTATUSCXCFACTURA() As String
            Get
                Return ResourceManager.GetString("FNT_SEMAFOROSTATUSCXCFACTURA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FNT_SEMAFOROTELEFONOCXCFACTURA() As String
            Get
                Return ResourceManager.GetString("FNT_SEMAFOROTELEFONOCXCFACTURA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Fondo_CxC() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Fondo_CxC", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property FondoContanet() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("FondoContanet", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Formato_Ejemplo_Importación_Póliza_de_Apertura() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Formato_Ejemplo_Importación_Póliza_de_Apertura", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Formato_ImportaPoliza() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Formato_ImportaPoliza", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Formato_ImportaPoliza2() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Formato_ImportaPoliza2", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property FormatoBalanzaComprobación_ArchivoEjemplo_() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FormatoBalanzaComprobación_ArchivoEjemplo_", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property FormatoCatalogoCuentas_ArchivoEjemplo_() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FormatoCatalogoCuentas_ArchivoEjemplo_", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property FormatoPolizasContables_ArchivoEjemplo_() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FormatoPolizasContables_ArchivoEjemplo_", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Get_Pagos() As String
            Get
                Return ResourceManager.GetString("Get_Pagos", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Group() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Group", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Group_Idea() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Group_Idea", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Invoices() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Invoices", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Loan() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Loan", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property OlapCube20140904174338() As String
            Get
                Return ResourceManager.GetString("OlapCube20140904174338", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property PólizasListado02() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("PólizasListado02", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Rename() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Rename", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Report_Information() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Report_Information", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Report_Information_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Report_Information_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Report_New() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Report_New", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Report_Search() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Report_Search", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property REPORTEDEFLUJOCXC() As String
            Get
                Return ResourceManager.GetString("REPORTEDEFLUJOCXC", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property ReporteFlujo02() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("ReporteFlujo02", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property ReporteFlujo03_01() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("ReporteFlujo03_01", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property ReporteFlujo03_02() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("ReporteFlujo03_02", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_BalanzaAgrupadaSAT() As String
            Get
                Return ResourceManager.GetString("script_BalanzaAgrupadaSAT", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_BalanzaAgrupadaSAT2() As String
            Get
                Return ResourceManager.GetString("script_BalanzaAgrupadaSAT2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_BalanzaAgrupadaSATSumarizadaNivelX() As String
            Get
                Return ResourceManager.GetString("script_BalanzaAgrupadaSATSumarizadaNivelX", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcAntiguedadDeSaldosQueryPrincipal() As String
            Get
                Return ResourceManager.GetString("script_cxcAntiguedadDeSaldosQueryPrincipal", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcAuxCuentasAnioDeptoNivel() As String
            Get
                Return ResourceManager.GetString("script_cxcAuxCuentasAnioDeptoNivel", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcAuxiliarCuentasDeptoNivel() As String
            Get
                Return ResourceManager.GetString("script_cxcAuxiliarCuentasDeptoNivel", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcAuxiliarDeCuentas() As String
            Get
                Return ResourceManager.GetString("script_cxcAuxiliarDeCuentas", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcAuxiliarDeCuentasAnioDepto() As String
            Get
                Return ResourceManager.GetString("script_cxcAuxiliarDeCuentasAnioDepto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcAuxiliarDeCuentasAnual() As String
            Get
                Return ResourceManager.GetString("script_cxcAuxiliarDeCuentasAnual", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcAuxiliarDeCuentasDepto() As String
            Get
                Return ResourceManager.GetString("script_cxcAuxiliarDeCuentasDepto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcBalanzaDeComprobacion() As String
            Get
                Return ResourceManager.GetString("script_cxcBalanzaDeComprobacion", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcBalanzaDeComprobacionAnual() As String
            Get
                Return ResourceManager.GetString("script_cxcBalanzaDeComprobacionAnual", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcPolizasxFecha() As String
            Get
                Return ResourceManager.GetString("script_cxcPolizasxFecha", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcPolizasxFechaConUUID() As String
            Get
                Return ResourceManager.GetString("script_cxcPolizasxFechaConUUID", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcSemaforoFacturasNoPagadas31A45DIAS() As String
            Get
                Return ResourceManager.GetString("script_cxcSemaforoFacturasNoPagadas31A45DIAS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcSemaforoFacturasNoPagadasHASTA30DIAS() As String
            Get
                Return ResourceManager.GetString("script_cxcSemaforoFacturasNoPagadasHASTA30DIAS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcSemaforoFacturasNoPagadasMASDE45DIAS() As String
            Get
                Return ResourceManager.GetString("script_cxcSemaforoFacturasNoPagadasMASDE45DIAS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxcSemaforoFacturasNoPagadasTODAS() As String
            Get
                Return ResourceManager.GetString("script_cxcSemaforoFacturasNoPagadasTODAS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_cxpAntiguedadDeSaldosQueryPrincipal() As String
            Get
                Return ResourceManager.GetString("script_cxpAntiguedadDeSaldosQueryPrincipal", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_sinfBalanceGeneral() As String
            Get
                Return ResourceManager.GetString("script_sinfBalanceGeneral", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property script_sinfEstadoDeResultados() As String
            Get
                Return ResourceManager.GetString("script_sinfEstadoDeResultados", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property semaphore_ico() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("semaphore_ico", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property sinf_02() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sinf_02", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfBalanceGeneral() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfBalanceGeneral", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfBalanceGeneral01() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfBalanceGeneral01", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfBalanceGeneral011() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfBalanceGeneral011", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfBalanceGeneral05_1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfBalanceGeneral05_1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfBalanceGeneral06() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfBalanceGeneral06", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfBalanceGeneral06_3() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfBalanceGeneral06_3", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfBalanceGeneral1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfBalanceGeneral1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultados() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultados", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultados01() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultados01", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultados011() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultados011", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultados05() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultados05", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultados051() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultados051", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultados07() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultados07", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultados1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultados1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultados10() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultados10", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultados11() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultados11", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultados12() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultados12", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultados12_1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultados12_1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultados12_2() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultados12_2", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultadosXdepto01() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultadosXdepto01", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultadosXdepto02() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultadosXdepto02", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultadosXdepto03() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultadosXdepto03", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfEstadodeResultadosXdepto04() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfEstadodeResultadosXdepto04", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfFlujoAuxiliarDeCuentasAnio03() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfFlujoAuxiliarDeCuentasAnio03", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfFlujoAuxiliarDeCuentasAnio031() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfFlujoAuxiliarDeCuentasAnio031", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfFlujoAuxiliarDeCuentasMes03() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfFlujoAuxiliarDeCuentasMes03", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfFlujoAuxiliarDeCuentasMes031() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfFlujoAuxiliarDeCuentasMes031", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfFlujoBalanzaDeComprobación08() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfFlujoBalanzaDeComprobación08", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfFlujoBalanzaDeComprobación081() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfFlujoBalanzaDeComprobación081", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfSaldosAcumulados() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfSaldosAcumulados", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfSaldosAcumulados01() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfSaldosAcumulados01", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfSaldosAcumulados011() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfSaldosAcumulados011", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfSaldosAcumulados1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfSaldosAcumulados1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfSaldosDiarios() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfSaldosDiarios", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfSaldosDiarios01() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfSaldosDiarios01", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfSaldosDiarios011() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfSaldosDiarios011", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property sinfSaldosDiarios1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("sinfSaldosDiarios1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property SP_CXC_CreateCuentaContable() As String
            Get
                Return ResourceManager.GetString("SP_CXC_CreateCuentaContable", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property SP_CXC_DATOSEMPRESA() As String
            Get
                Return ResourceManager.GetString("SP_CXC_DATOSEMPRESA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property SP_CXC_GENERAEDOSCTA() As String
            Get
                Return ResourceManager.GetString("SP_CXC_GENERAEDOSCTA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property SP_SINF_CONFIGGRAL() As String
            Get
                Return ResourceManager.GetString("SP_SINF_CONFIGGRAL", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property usp_SINF_ActualizaNivelesCuenta() As String
            Get
                Return ResourceManager.GetString("usp_SINF_ActualizaNivelesCuenta", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Window_Dialog() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Window_Dialog", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
