' Taken from 014's EntityObjects/CLS_DefinicionDashbardInfo.vb (lines 559-1288): the four classes no other file holds.
Namespace EntityObjects

''' <summary>
''' Holds one row of balance data with no logic of its own. Each property only reads or writes its
''' own private field, so setting one never changes another, and nothing checks ranges, signs or
''' dates. A fresh instance has 0 in every Integer and Decimal member, Date.MinValue in ultfha and
''' Nothing in every String. A caller therefore cannot tell an unset value from a real zero without
''' keeping its own flag.
''' </summary>
Public Class CLS_SubirDatosPHRInfo

    ''' <summary>
    ''' anio accepts any Integer, including 0 and negative values. Its column string FieldNames.Anio
    ''' differs from the property only in the capital A.
    ''' </summary>
    Private m_anio As Integer
    Public Property anio() As Integer
        Get
            Return m_anio
        End Get
        Set(value As Integer)
            m_anio = value
        End Set
    End Property

    Private m_tipoinf As Integer
    Public Property tipoinf() As Integer
        Get
            Return m_tipoinf
        End Get
        Set(value As Integer)
            m_tipoinf = value
        End Set
    End Property

    ''' <summary>
    ''' cuenta, depto and sucursal are independent Integer values whose only default is 0, so a
    ''' record whose sucursal was never set reads as sucursal 0.
    ''' </summary>
    Private m_cuenta As Integer
    Public Property cuenta() As Integer
        Get
            Return m_cuenta
        End Get
        Set(value As Integer)
            m_cuenta = value
        End Set
    End Property

    Private m_depto As Integer
    Public Property depto() As Integer
        Get
            Return m_depto
        End Get
        Set(value As Integer)
            m_depto = value
        End Set
    End Property

    Private m_sucursal As Integer
    Public Property sucursal() As Integer
        Get
            Return m_sucursal
        End Get
        Set(value As Integer)
            m_sucursal = value
        End Set
    End Property


    ''' <summary>
    ''' The balance fields are Decimal, so they keep the fraction stored in the book's numeric
    ''' columns.
    ''' </summary>
    Private m_sal00 As Decimal
    Public Property sal00() As Decimal
        Get
            Return m_sal00
        End Get
        Set(value As Decimal)
            m_sal00 = value
        End Set
    End Property
    ''' <summary>
    ''' ene to dic are twelve Decimal slots that follow sal00, each with its own field. Each has a
    ''' column string of the same spelling but a capital first letter (Ene to Dic). This class holds
    ''' no total and no month index, so adding them up or picking one by month number is left to
    ''' callers.
    ''' </summary>
    Private m_ene As Decimal
    Public Property ene() As Decimal
        Get
            Return m_ene
        End Get
        Set(value As Decimal)
            m_ene = value
        End Set
    End Property
    Private m_feb As Decimal
    Public Property feb() As Decimal
        Get
            Return m_feb
        End Get
        Set(value As Decimal)
            m_feb = value
        End Set
    End Property
    Private m_mar As Decimal
    Public Property mar() As Decimal
        Get
            Return m_mar
        End Get
        Set(value As Decimal)
            m_mar = value
        End Set
    End Property
    Private m_abr As Decimal
    Public Property abr() As Decimal
        Get
            Return m_abr
        End Get
        Set(value As Decimal)
            m_abr = value
        End Set
    End Property
    Private m_may As Decimal
    Public Property may() As Decimal
        Get
            Return m_may
        End Get
        Set(value As Decimal)
            m_may = value
        End Set
    End Property
    Private m_jun As Decimal
    Public Property jun() As Decimal
        Get
            Return m_jun
        End Get
        Set(value As Decimal)
            m_jun = value
        End Set
    End Property
    Private m_jul As Decimal
    Public Property jul() As Decimal
        Get
            Return m_jul
        End Get
        Set(value As Decimal)
            m_jul = value
        End Set
    End Property

    Private m_ago As Decimal
    Public Property ago() As Decimal
        Get
            Return m_ago
        End Get
        Set(value As Decimal)
            m_ago = value
        End Set
    End Property
    Private m_sep As Decimal
    Public Property sep() As Decimal
        Get
            Return m_sep
        End Get
        Set(value As Decimal)
            m_sep = value
        End Set
    End Property
    Private m_oct As Decimal
    Public Property oct() As Decimal
        Get
            Return m_oct
        End Get
        Set(value As Decimal)
            m_oct = value
        End Set
    End Property
    Private m_nov As Decimal
    Public Property nov() As Decimal
        Get
            Return m_nov
        End Get
        Set(value As Decimal)
            m_nov = value
        End Set
    End Property
    Private m_dic As Decimal
    Public Property dic() As Decimal
        Get
            Return m_dic
        End Get
        Set(value As Decimal)
            m_dic = value
        End Set
    End Property
    ''' <summary>
    ''' ini is free text kept exactly as assigned, with no trimming or length check. Unset, it stays
    ''' Nothing, which differs from an empty string when compared with Is Nothing or written back.
    ''' </summary>
    Private m_ini As String
    Public Property ini() As String
        Get
            Return m_ini
        End Get
        Set(value As String)
            m_ini = value
        End Set
    End Property
    ''' <summary>
    ''' ultfha is a Date, so an unset value reads as Date.MinValue rather than Nothing.
    ''' </summary>
    Private m_ultfha As Date
    Public Property ultfha() As Date
        Get
            Return m_ultfha
        End Get
        Set(value As Date)
            m_ultfha = value
        End Set
    End Property
    ''' <summary>
    ''' cuentadepto is an Integer kept alongside cuenta and depto. Nothing here keeps the three in
    ''' step; each is set on its own.
    ''' </summary>
    Private m_cuentadepto As Integer
    Public Property cuentadepto() As Integer
        Get
            Return m_cuentadepto
        End Get
        Set(value As Integer)
            m_cuentadepto = value
        End Set
    End Property
    ''' <summary>
    ''' t00 starts a group of four Decimal totals (t00, tmes, tacu, tmesant) whose column strings
    ''' are T00, Tmes, Tacu and TMesAnt. None of them is computed from the monthly fields, so a
    ''' caller must fill each one itself.
    ''' </summary>
    Private m_t00 As Decimal
    Public Property t00() As Decimal
        Get
            Return m_t00
        End Get
        Set(value As Decimal)
            m_t00 = value
        End Set
    End Property
    ''' <summary>
    ''' tmes, tacu and tmesant sit beside t00 as Decimal fields, while tnombremes is the only text
    ''' field in that group.
    ''' </summary>
    Private m_tmes As Decimal 'Titulo balance Mes
    Public Property tmes() As Decimal
        Get
            Return m_tmes
        End Get
        Set(value As Decimal)
            m_tmes = value
        End Set
    End Property
    Private m_tacu As Decimal
    Public Property tacu() As Decimal
        Get
            Return m_tacu
        End Get
        Set(value As Decimal)
            m_tacu = value
        End Set
    End Property
    Private m_tmesant As Decimal
    Public Property tmesant() As Decimal
        Get
            Return m_tmesant
        End Get
        Set(value As Decimal)
            m_tmesant = value
        End Set
    End Property
    ''' <summary>
    ''' The column string for tnombremes is "TnombreMes", while its constant is named TNombreMes, so
    ''' the constant's name and the text it holds differ in case.
    ''' </summary>
    Private m_tnombremes As String
    Public Property tnombremes() As String
        Get
            Return m_tnombremes
        End Get
        Set(value As String)
            m_tnombremes = value
        End Set
    End Property
    ''' <summary>
    ''' These are auto-implemented String properties with no explicit backing field. Each starts as
    ''' Nothing, unlike the Integer month fields above, which start at 0.
    ''' </summary>
    Public Property TendMovtosMes01 As String
    ''' <summary>
    ''' Like TendMovtosMes01, this property and the ten after it are Strings. Any amounts they carry
    ''' stay as text until a caller parses them, using the culture the text was written in.
    ''' </summary>
    Public Property TendMovtosMes02 As String
    Public Property TendMovtosMes03 As String
    Public Property TendMovtosMes04 As String
    Public Property TendMovtosMes05 As String
    Public Property TendMovtosMes06 As String
    Public Property TendMovtosMes07 As String
    Public Property TendMovtosMes08 As String
    Public Property TendMovtosMes09 As String
    Public Property TendMovtosMes10 As String
    Public Property TendMovtosMes11 As String
    Public Property TendMovtosMes12 As String

    ''' <summary>
    ''' FieldNames holds only String constants, and CLS_SubirDatosPHRInfo itself never reads them;
    ''' callers use them to name columns. Because they are Const, their text is copied into each
    ''' compiled caller. Changing a value here therefore reaches another assembly only after that
    ''' assembly is rebuilt.
    ''' </summary>
    Public Class FieldNames

        Public Const Anio As String = "Anio"
        Public Const Tipoinf As String = "TipoInf"
        Public Const Cuenta As String = "Cuenta"
        Public Const Depto As String = "Depto"
        Public Const Sucursal As String = "Sucursal"
        Public Const Sal00 As String = "Sal00"
        Public Const Ene As String = "Ene"
        Public Const Feb As String = "Feb"
        Public Const Mar As String = "Mar"
        Public Const Abr As String = "Abr"
        Public Const May As String = "May"
        Public Const Jun As String = "Jun"
        Public Const Jul As String = "Jul"
        Public Const Ago As String = "Ago"
        Public Const Sep As String = "Sep"
        Public Const Oct As String = "Oct"
        Public Const Nov As String = "Nov"
        Public Const Dic As String = "Dic"
        Public Const Ini As String = "Ini"
        Public Const UltFha As String = "UltFha"
        Public Const CuentaDepto As String = "CuentaDepto"
        Public Const T00 As String = "T00"
        Public Const Tmes As String = "Tmes"
        Public Const Tacu As String = "Tacu"
        Public Const TMesAnt As String = "TMesAnt"
        Public Const TNombreMes As String = "TnombreMes"
        ''' <summary>
        ''' TBalance1 to TBalance3, TResultados1 to TResultados3 and SaldoOCTAnt, SaldoNOVAnt,
        ''' SaldoDICAnt are column names with no matching property on this class. A value read from
        ''' those columns cannot be kept on an instance of it.
        ''' </summary>
        Public Const TBalance1 As String = "TBalance1"
        Public Const TBalance2 As String = "TBalance2"
        Public Const TBalance3 As String = "TBalance3"
        Public Const TResultados1 As String = "TResultados1"
        Public Const TResultados2 As String = "TResultados2"
        Public Const TResultados3 As String = "TResultados3"
        Public Const SaldoOCTAnt As String = "SaldoOCTAnt"
        Public Const SaldoNOVAnt As String = "SaldoNOVAnt"
        Public Const SaldoDICAnt As String = "SaldoDICAnt"
        ''' <summary>
        ''' TendMovtosMes01 to TendMovtosMes12 are the only constants in this class whose text
        ''' matches its property name letter for letter.
        ''' </summary>
        Public Const TendMovtosMes01 As String = "TendMovtosMes01"
        Public Const TendMovtosMes02 As String = "TendMovtosMes02"
        Public Const TendMovtosMes03 As String = "TendMovtosMes03"
        Public Const TendMovtosMes04 As String = "TendMovtosMes04"
        Public Const TendMovtosMes05 As String = "TendMovtosMes05"
        Public Const TendMovtosMes06 As String = "TendMovtosMes06"
        Public Const TendMovtosMes07 As String = "TendMovtosMes07"
        Public Const TendMovtosMes08 As String = "TendMovtosMes08"
        Public Const TendMovtosMes09 As String = "TendMovtosMes09"
        Public Const TendMovtosMes10 As String = "TendMovtosMes10"
        Public Const TendMovtosMes11 As String = "TendMovtosMes11"
        Public Const TendMovtosMes12 As String = "TendMovtosMes12"


    End Class

End Class

''' <summary>
''' Holds one record of back-office settings: twelve Integer values and one String. There is no
''' logic beyond reading and writing each field. Every getter and setter goes through Me, which
''' behaves the same as the unqualified field access used in the other classes here.
''' </summary>
Public Class CLS_ConfigBackOffice_ConfigInfo

    ''' <summary>
    ''' BkCatMesesFormu is declared as Int32 and the remaining settings as Integer. They are the
    ''' same type, so every numeric setting here starts at 0 when unset.
    ''' </summary>
    Private m_BkCatMesesFormu As Int32
    ''' <summary>
    ''' This setter names its parameter ByVal Value while the others use value. Parameters are ByVal
    ''' by default and Visual Basic names ignore case, so both forms behave alike.
    ''' </summary>
    Public Property BkCatMesesFormu() As Int32
        Get
            Return m_BkCatMesesFormu
        End Get
        Set(ByVal Value As Int32)
            m_BkCatMesesFormu = Value
        End Set
    End Property


    Private m_BkCatEmpresas As Integer
    ''' <summary>
    ''' The property is spelled BkCatempresas while its field and column use BkCatEmpresas.
    ''' BktendenciasTem, BkCatcompara, idDashMnconsej and bktmpvariation differ from their columns
    ''' in the same way. Visual Basic binds names without regard to case, but .NET reflection calls
    ''' such as GetProperty match case exactly unless BindingFlags.IgnoreCase is passed.
    ''' </summary>
    Public Property BkCatempresas() As Integer
        Get
            Return Me.m_BkCatEmpresas
        End Get
        Set(value As Integer)
            Me.m_BkCatEmpresas = value
        End Set
    End Property

    ''' <summary>
    ''' CodNumPlantilla, BkCatMesesFormu, BkCatUENS, idDashbordMenuT, idDashbordMnSuc,
    ''' ctaestadhabdisp, ctaestadhabocup and ctasEstadistic match their column strings letter for
    ''' letter. These eight also bind under case-sensitive name matching.
    ''' </summary>
    Private m_CodNumPlantilla As Integer
    Public Property CodNumPlantilla() As Integer
        Get
            Return Me.m_CodNumPlantilla
        End Get
        Set(value As Integer)
            Me.m_CodNumPlantilla = value
        End Set
    End Property

    Private m_BkCatUENS As Integer
    Public Property BkCatUENS() As Integer
        Get
            Return Me.m_BkCatUENS
        End Get
        Set(value As Integer)
            Me.m_BkCatUENS = value
        End Set
    End Property

    Private m_BkTendenciasTem As Integer
    Public Property BktendenciasTem() As Integer
        Get
            Return Me.m_BkTendenciasTem
        End Get
        Set(value As Integer)
            Me.m_BkTendenciasTem = value
        End Set
    End Property

    Private m_BkCatCompara As Integer
    Public Property BkCatcompara() As Integer
        Get
            Return Me.m_BkCatCompara
        End Get
        Set(value As Integer)
            Me.m_BkCatCompara = value
        End Set
    End Property

    Private m_idDashbordMenuT As Integer
    Public Property idDashbordMenuT() As Integer
        Get
            Return Me.m_idDashbordMenuT
        End Get
        Set(value As Integer)
            Me.m_idDashbordMenuT = value
        End Set
    End Property

    Private m_idDashbordMnSuc As Integer
    Public Property idDashbordMnSuc() As Integer
        Get
            Return Me.m_idDashbordMnSuc
        End Get
        Set(value As Integer)
            Me.m_idDashbordMnSuc = value
        End Set
    End Property

    ''' <summary>
    ''' ctaestadhabdisp and ctaestadhabocup are separate Integer values. Nothing here relates them
    ''' to each other or to the text in ctasEstadistic.
    ''' </summary>
    Private m_ctaestadhabdisp As Integer
    Public Property ctaestadhabdisp() As Integer
        Get
            Return Me.m_ctaestadhabdisp
        End Get
        Set(value As Integer)
            Me.m_ctaestadhabdisp = value
        End Set
    End Property

    Private m_ctaestadhabocup As Integer
    Public Property ctaestadhabocup() As Integer
        Get
            Return Me.m_ctaestadhabocup
        End Get
        Set(value As Integer)
            Me.m_ctaestadhabocup = value
        End Set
    End Property

    Private m_bktmpvariation As Integer
    Public Property bktmpvariation() As Integer
        Get
            Return Me.m_bktmpvariation
        End Get
        Set(value As Integer)
            Me.m_bktmpvariation = value
        End Set
    End Property

    Private m_idDashMnConsej As Integer
    Public Property idDashMnconsej() As Integer
        Get
            Return Me.m_idDashMnConsej
        End Get
        Set(value As Integer)
            Me.m_idDashMnConsej = value
        End Set
    End Property

    ''' <summary>
    ''' ctasEstadistic is the only text setting in this record. It starts as Nothing rather than 0.
    ''' </summary>
    Private m_ctasEstadistic As String
    Public Property ctasEstadistic() As String
        Get
            Return Me.m_ctasEstadistic
        End Get
        Set(value As String)
            Me.m_ctasEstadistic = value
        End Set
    End Property

    ''' <summary>
    ''' FieldNames has one constant for each of the thirteen properties. The constants follow the
    ''' column spelling, so bktmpVariation and BkCatEmpresas are not the exact names of the
    ''' properties they pair with.
    ''' </summary>
    Public Class FieldNames
        Public Const BkCatMesesFormu As String = "BkCatMesesFormu"
        Public Const BkCatEmpresas As String = "BkCatEmpresas"
        Public Const CodNumPlantilla As String = "CodNumPlantilla"
        Public Const BkCatUENS As String = "BkCatUENS"
        Public Const BkTendenciasTem As String = "BkTendenciasTem"
        Public Const BkCatCompara As String = "BkCatCompara"
        Public Const idDashbordMenuT As String = "idDashbordMenuT"
        Public Const idDashbordMnSuc As String = "idDashbordMnSuc"
        Public Const ctaestadhabdisp As String = "ctaestadhabdisp"
        Public Const ctaestadhabocup As String = "ctaestadhabocup"
        Public Const bktmpVariation As String = "bktmpVariation"
        Public Const idDashMnConsej As String = "idDashMnConsej"
        Public Const ctasEstadistic As String = "ctasEstadistic"
    End Class

End Class

''' <summary>
''' Holds one catalogue record of fifteen properties with no logic. Cuenta, Depto, CuentaDepto and
''' Nivel are Integer; TipoGeneral, Descripcion, cta1 to cta8 and tipo are text. Each property has
''' one FieldNames constant.
''' </summary>
Public Class CLS_ConfigCatalogoMaestroInfo

    Private m_Cuenta As Integer
    Public Property Cuenta() As Integer
        Get
            Return m_Cuenta
        End Get
        Set(ByVal Value As Integer)
            m_Cuenta = Value
        End Set
    End Property

    Private m_Depto As Integer
    Public Property Depto() As Integer
        Get
            Return m_Depto
        End Get
        Set(ByVal Value As Integer)
            m_Depto = Value
        End Set
    End Property

    ''' <summary>
    ''' TipoGeneral and tipo are two independent String fields. Setting one leaves the other
    ''' unchanged, and both start as Nothing.
    ''' </summary>
    Private m_TipoGeneral As String
    Public Property TipoGeneral() As String
        Get
            Return m_TipoGeneral
        End Get
        Set(ByVal Value As String)
            m_TipoGeneral = Value
        End Set
    End Property

    ''' <summary>
    ''' CuentaDepto is set separately from Cuenta and Depto, and nothing in this class keeps them
    ''' consistent with each other.
    ''' </summary>
    Private m_CuentaDepto As Integer
    Public Property CuentaDepto() As Integer
        Get
            Return m_CuentaDepto
        End Get
        Set(ByVal Value As Integer)
            m_CuentaDepto = Value
        End Set
    End Property

    Private m_Descripcion As String
    Public Property Descripcion() As String
        Get
            Return m_Descripcion
        End Get
        Set(ByVal Value As String)
            m_Descripcion = Value
        End Set
    End Property

    ''' <summary>
    ''' Nivel accepts any Integer, with 0 as its unset value; no rule here limits its range.
    ''' </summary>
    Private m_Nivel As Integer
    Public Property Nivel() As Integer
        Get
            Return m_Nivel
        End Get
        Set(ByVal Value As Integer)
            m_Nivel = Value
        End Set
    End Property

    ''' <summary>
    ''' cta1 to cta8 are text while Cuenta, Depto and CuentaDepto are Integer. A value such as
    ''' "0101" keeps its leading zero here but becomes 101 once converted to Integer.
    ''' </summary>
    Private m_cta1 As String
    Public Property cta1() As String
        Get
            Return m_cta1
        End Get
        Set(ByVal Value As String)
            m_cta1 = Value
        End Set
    End Property
    
    Private m_cta2 As String
    Public Property cta2() As String
        Get
            Return m_cta2
        End Get
        Set(ByVal Value As String)
            m_cta2 = Value
        End Set
    End Property
    
    Private m_cta3 As String
    Public Property cta3() As String
        Get
            Return m_cta3
        End Get
        Set(ByVal Value As String)
            m_cta3 = Value
        End Set
    End Property

    Private m_cta4 As String
    Public Property cta4() As String
        Get
            Return m_cta4
        End Get
        Set(ByVal Value As String)
            m_cta4 = Value
        End Set
    End Property

    Private m_cta5 As String
    Public Property cta5() As String
        Get
            Return m_cta5
        End Get
        Set(ByVal Value As String)
            m_cta5 = Value
        End Set
    End Property

    Private m_cta6 As String
    Public Property cta6() As String
        Get
            Return m_cta6
        End Get
        Set(ByVal Value As String)
            m_cta6 = Value
        End Set
    End Property

    Private m_cta7 As String
    Public Property cta7() As String
        Get
            Return m_cta7
        End Get
        Set(ByVal Value As String)
            m_cta7 = Value
        End Set
    End Property

    Private m_cta8 As String
    Public Property cta8() As String
        Get
            Return m_cta8
        End Get
        Set(ByVal Value As String)
            m_cta8 = Value
        End Set
    End Property

    Private m_tipo As String
    Public Property tipo() As String
        Get
            Return m_tipo
        End Get
        Set(ByVal Value As String)
            m_tipo = Value
        End Set
    End Property

    ''' <summary>
    ''' The constants Cta1 to Cta8 and Tipo differ in case from the properties cta1 to cta8 and
    ''' tipo. A lookup that pairs them by exact name finds no match for those nine.
    ''' </summary>
    Public Class FieldNames
        Public Const Cuenta As String = "Cuenta"
        Public Const Depto As String = "Depto"
        Public Const TipoGeneral As String = "TipoGeneral"
        Public Const CuentaDepto As String = "CuentaDepto"
        Public Const Descripcion As String = "Descripcion"
        Public Const Nivel As String = "Nivel"
        Public Const Cta1 As String = "Cta1"
        Public Const Cta2 As String = "Cta2"
        Public Const Cta3 As String = "Cta3"
        Public Const Cta4 As String = "Cta4"
        Public Const Cta5 As String = "Cta5"
        Public Const Cta6 As String = "Cta6"
        Public Const Cta7 As String = "Cta7"
        Public Const Cta8 As String = "Cta8"
        Public Const Tipo As String = "Tipo"
    End Class

End Class

''' <summary>
''' Holds one record made of an Integer key and two descriptions, with no checks or logic of its
''' own.
''' </summary>
Public Class CLS_ConfigEmpresasInfo

    ''' <summary>
    ''' ClaveHotel is an Integer and starts at 0 when unset, so a record with no key looks the same
    ''' as one whose key is 0.
    ''' </summary>
    Private m_ClaveHotel As Integer
    Public Property ClaveHotel() As Integer
        Get
            Return m_ClaveHotel
        End Get
        Set(ByVal Value As Integer)
            m_ClaveHotel = Value
        End Set
    End Property

    ''' <summary>
    ''' Descripcion and DescripcionLarga are free text kept as given. Nothing here trims them,
    ''' limits their length or requires one when the other is set.
    ''' </summary>
    Private m_Descripcion As String
    Public Property Descripcion() As String
        Get
            Return m_Descripcion
        End Get
        Set(ByVal Value As String)
            m_Descripcion = Value
        End Set
    End Property

    Private m_DescripcionLarga As String
    Public Property DescripcionLarga() As String
        Get
            Return m_DescripcionLarga
        End Get
        Set(ByVal Value As String)
            m_DescripcionLarga = Value
        End Set
    End Property

    ''' <summary>
    ''' The column strings differ from the property names: Descripcion is stored under
    ''' DescripcionHote and DescripcionLarga under DescripcionLarg. Only the string reaches the
    ''' database, so keep it exactly as written when renaming a property.
    ''' </summary>
    Public Class FieldNames
        Public Const ClaveHotel As String = "ClaveHotel"
        Public Const Descripcion As String = "DescripcionHote"
        Public Const DescripcionLarga As String = "DescripcionLarg"
    End Class

End Class

End Namespace
