' The CFDI library's complement entities (written from their callers in 004): foreign trade, INE, third-party
' payments, fiscal legends, partial construction services, notaries, vehicle sales; and the older CFD entity.
Namespace Enumerations
    ''' <summary>
    ''' Only the tax type of CLS_Retencion in the third-party payments complement uses this enum;
    ''' every other Impuesto property in these entities is a plain String.
    ''' </summary>
    Public Enum enumImpuestoRetencion
        ISR
        IVA
    End Enum
End Namespace

Namespace Entities
    ''' <summary>
    ''' Base of every address in these complements: DescInmueble, CLS_Domicilio,
    ''' CLS_InformacionFiscalTercero and CLS_Inmueble inherit all ten fields from it. Each field
    ''' starts as "", so an unset part reads as empty text and never as Nothing.
    ''' </summary>
    Public Class DomicilioEntity
        Public Property Calle As String = ""
        Public Property NoExterior As String = ""
        Public Property NoInterior As String = ""
        Public Property Colonia As String = ""
        Public Property Localidad As String = ""
        Public Property Referencia As String = ""
        Public Property Municipio As String = ""
        Public Property Estado As String = ""
        Public Property Pais As String = ""
        Public Property CodigoPostal As String = ""
    End Class
    ''' <summary>
    ''' The two addresses are not created here and stay Nothing until a caller assigns them, while
    ''' Nombre starts as "".
    ''' </summary>
    Public Class EmisorEntity
        Public Property Nombre As String = ""
        Public Property DomicilioFiscal As DomicilioEntity
        Public Property ExpedidoEn As DomicilioEntity
    End Class
    ''' <summary>
    ''' Domicilio starts as Nothing; Nombre and Email start as "".
    ''' </summary>
    Public Class ReceptorEntity
        Public Property Nombre As String = ""
        Public Property Email As String = ""
        Public Property Domicilio As DomicilioEntity
    End Class
    ''' <summary>A CFD as the older (pre-3.3) model describes it.</summary>
    Public Class ComprobanteEntity
        ''' <summary>
        ''' Both parties are created with the entity, so Emisor and Receptor are never Nothing on a
        ''' fresh instance, but their addresses still are.
        ''' </summary>
        Public Property Emisor As New EmisorEntity
        Public Property Receptor As New ReceptorEntity
    End Class

End Namespace

' The notaries' complement: its parts in namespace Entities.NotariosPublicosEntity (as the callers import it), the
' complement itself in Entities.Complementos.
Namespace Entities.NotariosPublicosEntity
    ''' <summary>
    ''' An address plus the type of property, so all the DomicilioEntity fields are available on
    ''' each listed property.
    ''' </summary>
    Public Class DescInmueble
        Inherits DomicilioEntity
        Public Property TipoInmueble As String = ""
    End Class
    Public Class DatosOperacion
        ''' <summary>
        ''' Numeric and date fields have no defaults of their own: an unset instrument number reads
        ''' 0 and an unset date reads Date.MinValue. No rule links MontoOperacion, Subtotal and IVA
        ''' here.
        ''' </summary>
        Public Property NumInstrumentoNotarial As Integer
        Public Property FechaInstNotarial As Date
        Public Property MontoOperacion As Decimal
        Public Property Subtotal As Decimal
        Public Property IVA As Decimal
    End Class
    ''' <summary>
    ''' NumNotaria is an Integer and defaults to 0; the text fields default to "".
    ''' </summary>
    Public Class DatosNotario
        Public Property CURP As String = ""
        Public Property NumNotaria As Integer
        Public Property EntidadFederativa As String = ""
        Public Property Adscripcion As String = ""
    End Class
    ''' <summary>
    ''' Shared shape of the single-party and co-owner classes below; every name and key field starts
    ''' as "".
    ''' </summary>
    Public Class Persona
        Public Property Nombre As String = ""
        Public Property ApellidoPaterno As String = ""
        Public Property ApellidoMaterno As String = ""
        Public Property RFC As String = ""
        Public Property CURP As String = ""
    End Class
    ''' <summary>
    ''' Adds nothing to Persona; it exists as a separate type so the acquirer and seller slots
    ''' cannot take each other's objects.
    ''' </summary>
    Public Class DatosUnAdquiriente
        Inherits Persona
    End Class
    Public Class DatosUnEnajenante
        Inherits Persona
    End Class
    ''' <summary>
    ''' Porcentaje is each co-owner's share. Nothing here checks its range or that the shares of a
    ''' list add up to any total.
    ''' </summary>
    Public Class DatosAdquirientesCopSC
        Inherits Persona
        Public Property Porcentaje As Decimal
    End Class
    Public Class DatosEnajenanteCopSC
        Inherits Persona
        Public Property Porcentaje As Decimal
    End Class
    ''' <summary>
    ''' Has a slot for one acquirer and a list for co-owners; nothing here ties CoproSocConyugalE to
    ''' which of them is filled. The two object slots start as Nothing.
    ''' </summary>
    Public Class DatosAdquirientee
        Public Property CoproSocConyugalE As String = ""
        Public Property DatosUnAdquiriente As DatosUnAdquiriente
        Public Property DatosAdquirientesCopSC As List(Of DatosAdquirientesCopSC)
    End Class
    ''' <summary>
    ''' Same layout as the acquirer side. Both DatosUnEnajenante and the co-owner list start as
    ''' Nothing, and no rule here keeps them consistent with the flag.
    ''' </summary>
    Public Class DatosEnajenante
        Public Property CoproSocConyugalE As String = ""
        Public Property DatosUnEnajenante As DatosUnEnajenante
        Public Property DatosEnajenanteCopSC As List(Of DatosEnajenanteCopSC)
    End Class
End Namespace

Namespace Entities.ComercioExteriorConstruccion
    ''' <summary>
    ''' Adds NumeroExterior and NumeroInterior next to the inherited NoExterior and NoInterior. They
    ''' are separate properties, so writing one pair leaves the other pair unchanged.
    ''' </summary>
    Public Class CLS_Domicilio
        Inherits DomicilioEntity
        Public Property NumeroExterior As String = ""
        Public Property NumeroInterior As String = ""
    End Class
    ''' <summary>
    ''' Domicilio starts as Nothing, so readers must check it before reading the street fields.
    ''' </summary>
    Public Class CLS_Emisor
        Public Property Curp As String = ""
        Public Property Domicilio As CLS_Domicilio
    End Class
    ''' <summary>
    ''' Holds only the owner's tax registration number and fiscal residence; both start as "".
    ''' </summary>
    Public Class CLS_Propietario
        Public Property PropietarioNumRegIdTrib As String = ""
        Public Property ResidenciaFiscal As String = ""
    End Class
    ''' <summary>
    ''' NumRegIdTrib is the foreign tax id, kept apart from Curp; the address starts as Nothing.
    ''' </summary>
    Public Class CLS_Receptor
        Public Property Curp As String = ""
        Public Property NumRegIdTrib As String = ""
        Public Property Domicilio As CLS_Domicilio
    End Class
    ''' <summary>
    ''' A recipient different from the receiver, with its own ids and address (Nothing until set).
    ''' </summary>
    Public Class CLS_Destinatario
        Public Property NumRegIdTrib As String = ""
        Public Property Rfc As String = ""
        Public Property Curp As String = ""
        Public Property Nombre As String = ""
        Public Property Domicilio As CLS_Domicilio
    End Class
    ''' <summary>
    ''' Brand, model, submodel and serial number of one item; all start as "".
    ''' </summary>
    Public Class CLS_DescripcionEspecifica
        Public Property Marca As String = ""
        Public Property Modelo As String = ""
        Public Property SubModelo As String = ""
        Public Property NumeroSerie As String = ""
    End Class
    ''' <summary>
    ''' Customs quantity, unit value and dollar value are independent Decimals (0 when unset);
    ''' nothing here computes ValorDolares from the others. DescripcionesEspecificas stays Nothing
    ''' until assigned.
    ''' </summary>
    Public Class CLS_Mercancia
        Public Property NoIdentificacion As String = ""
        Public Property FraccionArancelaria As String = ""
        Public Property CantidadAduana As Decimal
        Public Property UnidadAduana As String = ""
        Public Property ValorUnitarioAduana As Decimal
        Public Property ValorDolares As Decimal
        Public Property DescripcionesEspecificas As List(Of CLS_DescripcionEspecifica)
    End Class
    ''' <summary>
    ''' Version starts as "1.1". CertificadoOrigen and Subdivision are nullable, so Nothing (not
    ''' given) stays distinct from an explicit 0.
    ''' </summary>
    Public Class CLS_ComercioExteriorEntity
        Public Property Version As String = "1.1"
        Public Property MotivoTraslado As String = ""
        Public Property TipoOperacion As String = ""
        Public Property ClaveDePedimento As String = ""
        Public Property CertificadoOrigen As Integer?
        Public Property NumCertificadoOrigen As String = ""
        Public Property NumeroExportadorConfiable As String = ""
        Public Property Incoterm As String = ""
        Public Property Subdivision As Integer?
        Public Property Observaciones As String = ""
        ''' <summary>
        ''' The exchange rate and the dollar total are stored as given; nothing here derives
        ''' TotalUSD from the goods' ValorDolares.
        ''' </summary>
        Public Property TipoCambioUSD As Decimal
        Public Property TotalUSD As Decimal
        ''' <summary>
        ''' All four parties and the goods list start as Nothing, so a consumer must test each
        ''' before reading it.
        ''' </summary>
        Public Property Emisor As CLS_Emisor
        Public Property Propietario As CLS_Propietario
        Public Property Receptor As CLS_Receptor
        Public Property Destinatario As CLS_Destinatario
        Public Property Mercancias As List(Of CLS_Mercancia)
    End Class
End Namespace

Namespace Entities.INEConstruccion
    ''' <summary>
    ''' One accounting id of an entity; it is an Integer, so an unset one reads 0.
    ''' </summary>
    Public Class CLS_Contabilidad
        Public Property IdContabilidad As Integer
    End Class
    ''' <summary>
    ''' Each entity carries its own list of accounting ids; the list starts as Nothing.
    ''' </summary>
    Public Class CLS_Entidad
        Public Property ClaveEntidad As String = ""
        Public Property Ambito As String = ""
        Public Property Contabilidad As List(Of CLS_Contabilidad)
    End Class
    ''' <summary>
    ''' IdContabilidad also exists at the root, separate from the per-entity ids; Version starts as
    ''' "1.1".
    ''' </summary>
    Public Class CLS_INEEntity
        Public Property Version As String = "1.1"
        Public Property TipoProceso As String = ""
        Public Property TipoComite As String = ""
        Public Property IdContabilidad As Integer
        Public Property Entidad As List(Of CLS_Entidad)
    End Class
End Namespace

Namespace Entities.Complementos
    ''' <summary>
    ''' disposicionFiscal and norma have no initializer and start as Nothing, unlike textoLeyenda,
    ''' which starts as "".
    ''' </summary>
    Public Class CLS_Leyenda
        Public Property disposicionFiscal As String
        Public Property norma As String
        Public Property textoLeyenda As String = ""
    End Class
    ''' <summary>
    ''' Version "1.0"; Leyendas is Nothing until a caller builds the list.
    ''' </summary>
    Public Class CLS_LeyendasFiscales
        Public Property Version As String = "1.0"
        Public Property Leyendas As List(Of CLS_Leyenda)
    End Class
    ''' <summary>
    ''' The parts are named through Global.CFDLib because this class has the same name as their
    ''' namespace. Inside the class, an unqualified NotariosPublicosEntity would mean the class
    ''' itself, and its members do not include DescInmueble.
    ''' </summary>
    Public Class NotariosPublicosEntity
        Public Property Version As String = "1.0"
        Public Property DescInmuebles As List(Of Global.CFDLib.Entities.NotariosPublicosEntity.DescInmueble)
        Public Property DatosOeracion As Global.CFDLib.Entities.NotariosPublicosEntity.DatosOperacion
        Public Property DatosNotario As Global.CFDLib.Entities.NotariosPublicosEntity.DatosNotario
        Public Property DatosAdquiriente As Global.CFDLib.Entities.NotariosPublicosEntity.DatosAdquirientee
        Public Property DatosEnajenante As Global.CFDLib.Entities.NotariosPublicosEntity.DatosEnajenante
    End Class
    ''' <summary>
    ''' Version starts as "1.1"; AduanaFecha is a plain Date, so unset reads Date.MinValue rather
    ''' than Nothing.
    ''' </summary>
    Public Class VentaVehiculosEntity
        Public Property Version As String = "1.1"
        Public Property ClaveVehicular As String = ""
        Public Property NIV As String = ""
        Public Property Aduana As String = ""
        Public Property AduanaNumero As String = ""
        Public Property AduanaFecha As Date
    End Class
End Namespace

Namespace Entities.Complementos.PagoTerceros
    ''' <summary>
    ''' The third party's fiscal information is just an address, with every DomicilioEntity field.
    ''' </summary>
    Public Class CLS_InformacionFiscalTercero
        Inherits DomicilioEntity
    End Class
    Public Class CLS_InformacionAduanera
        Public Property Numero As String = ""
        Public Property Fecha As Date
        Public Property Aduana As String = ""
    End Class
    ''' <summary>
    ''' Impuesto is the enum (ISR or IVA) here. The transferred tax in CLS_Traslado takes its tax as
    ''' free text instead.
    ''' </summary>
    Public Class CLS_Retencion
        Public Property Impuesto As Enumerations.enumImpuestoRetencion
        Public Property Importe As Decimal
    End Class
    ''' <summary>
    ''' Tasa and Importe are stored as given; no calculation ties Importe to Tasa here.
    ''' </summary>
    Public Class CLS_Traslado
        Public Property Impuesto As String = ""
        Public Property Tasa As Decimal
        Public Property Importe As Decimal
    End Class
    Public Class CLS_Impuestos
        Public Property Retenciones As List(Of CLS_Retencion)
        Public Property Traslados As List(Of CLS_Traslado)
    End Class
    Public Class CLS_CuentaPredial
        Public Property Numero As String = ""
    End Class
    ''' <summary>
    ''' Importe is stored, not computed from Cantidad and ValorUnitario. Each part may carry its own
    ''' list of customs entries, which starts as Nothing.
    ''' </summary>
    Public Class CLS_Parte
        Public Property Cantidad As Decimal
        Public Property Unidad As String = ""
        Public Property NoIdentificacion As String = ""
        Public Property Descripcion As String = ""
        Public Property ValorUnitario As Decimal
        Public Property Importe As Decimal
        Public Property InformacionAduanera As List(Of CLS_InformacionAduanera)
    End Class
    ''' <summary>
    ''' Version starts as "1.1". The complement has one customs entry at its own level, separate
    ''' from the per-part lists. Every object and list slot starts as Nothing.
    ''' </summary>
    Public Class CLS_PorCuentadeTerceros
        Public Property Version As String = "1.1"
        Public Property RFC As String = ""
        Public Property Nombre As String = ""
        Public Property InformacionFiscalTercero As CLS_InformacionFiscalTercero
        Public Property InformacionAduanera As CLS_InformacionAduanera
        Public Property Parte As List(Of CLS_Parte)
        Public Property CuentaPredial As CLS_CuentaPredial
        Public Property Impuestos As CLS_Impuestos
    End Class
End Namespace

Namespace Entities.Servicios_parciales_construccion
    ''' <summary>
    ''' The property where the work is done, only as an address.
    ''' </summary>
    Public Class CLS_Inmueble
        Inherits DomicilioEntity
    End Class
    ''' <summary>
    ''' Version "1.0"; Inmueble starts as Nothing.
    ''' </summary>
    Public Class CLS_ServiciosParcialesEntity
        Public Property Version As String = "1.0"
        Public Property NumPerLicoAut As String = ""
        Public Property Inmueble As CLS_Inmueble
    End Class
End Namespace
