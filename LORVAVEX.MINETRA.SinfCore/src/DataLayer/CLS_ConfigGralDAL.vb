' Writes the general settings entity, CLS_GeneralConfigInfo, to the "eConfigGral" book through two
' methods, Insert and Update, added on top of an inherited data-access class. Both methods follow
' one path. They check the argument, copy each property into a list of CLS_FieldValues entries
' (column name, value and FieldType tag), then pass that list to the shared Functions helper along
' with the inherited ConnectionString. Update differs only by putting the record's Id first as
' num_doc and passing the same Id again as its own argument. Any failure, including a missing
' argument, reaches the caller as a plain Exception whose message starts with a class-and-method
' prefix.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Sinf
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace DataLayer
''' <summary>
''' Derives from the eBook general config data-access class. ConnectionString, which both methods
''' read, is not declared here, so it comes from that base.
''' </summary>
Public Class CLS_ConfigGralDAL
    Inherits CoreFoundation.eBook.DataLayer.Sinf.CLS_GeneralConfigDAL

#Region " Miembros"

#End Region

#Region " Constructores "
    ''' <summary>
    ''' This constructor has no body, but it still runs the base class's parameterless constructor
    ''' first, as every VB constructor without an explicit MyBase.New call does. Any setup the base
    ''' performs at construction therefore happens here too.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region " Propiedades "

    ''' <summary>
    ''' Writes one new settings record to the "eConfigGral" book on this object's ConnectionString. It
    ''' returns the Int32 that InsertinBook gives back, unchanged. A Nothing argument raises an
    ''' exception, and the Catch below prefixes that one too.
    ''' </summary>
    Public Overloads Function Insert(ByVal EntityObject As CLS_GeneralConfigInfo) As Int32

        ' Everything sits inside this Try, including the Nothing check, so every error that
        ' reaches the caller has passed through the Catch below.
        Try
            ' The Nothing test is the only check made on the argument; the property values go into
            ' the list without any validation.
            If EntityObject IsNot Nothing Then
                With EntityObject
                    ' Each entry pairs an eConfigGral column name with a property value and a
                    ' FieldType tag for the helper. Insert adds 48 entries. Update adds the same
                    ' 48 in the same order, with the same names, properties and tags, plus num_doc
                    ' in front. A new column therefore has to go into both lists to be written on
                    ' insert and on update.
                    Dim list As New List(Of CLS_FieldValues)
                    With EntityObject
                        ' Values go in as the properties return them; only the entries wrapped in
                        ' CStr are turned into a String first.
                        list.Add(New CLS_FieldValues("AfectaIVAenChequesCxP", .AfectaIVAenChequesCxP, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("AfectaIVAenPagosCxC", .AfectaIVAenPagosCxC, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("ctaEquivContpaqCLIENTES", .ctaEquivContpaqCLIENTES, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("ctaEquivContpaqPROVEED", .ctaEquivContpaqPROVEED, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaDescuento", .CveCtaDescuento, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaGastoGeneral", .CveCtaGastoGeneral, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIngresoPolizaApertura", .CveCtaIngresoPolizaApertura, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaISH", .CveCtaISH, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaISR", .CveCtaISR, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIva0", .CveCtaIva0, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIva11", .CveCtaIva11, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIva16", .CveCtaIva16, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIvaXacreeditable", .CveCtaIvaAcreeditable, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIvaExento", .CveCtaIvaExento, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIvaTrasladado16", .CveCtaIvaTrasladado16, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIvaXacreeditar", .CveCtaIvaXacreeditar, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaMayorClientes", .CveCtaMayorClientes, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaMayorProdcts", .CveCtaMayorProdcts, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaMayorProveedores", .CveCtaMayorProveedores, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaPagoPolizaApertura", .CveCtaPagoPolizaApertura, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaPropinaFront", .CveCtaPropinaFront, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveFiltroFacturasAPolizas", .CveFiltroFacturasAPolizas, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("FiltraFacturasAPolizas", .FiltraFacturasAPolizas, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("FolioPolizaApertura", CStr(.FolioPolizaApertura), FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("idProyectoCompras", .idProyectoCompras, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("idProyectoDalvatix", .idProyectoDalvatix, FieldType.fieldInteger))
                        list.Add(New CLS_FieldValues("idProyectoGuardata", .idProyectoGuardata, FieldType.fieldInteger))
                        list.Add(New CLS_FieldValues("IsCuentaEquivalencia", CStr(.IsCuentaEquivalencia), FieldType.fieldLong))
                        list.Add(New CLS_FieldValues("lFuncionamientoPantallaDOS", .lFuncionamientoPantallaDOS, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("lValidarUsuariosConectados", .lValidarUsuariosConectados, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("ResponsableCXC", .ResponsableCXC, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CuentasOmitir", .CuentasOmitir, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CveCtaAjuste", .CveCtaAjuste, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CveCtaImpDerecho", .CveCtaImpDerecho, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CveCtaUtilidadUSD", .CveCtaUtilidadUSD, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CveCtaPerdidaUSD", .CveCtaPerdidaUSD, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CveFlujoPagosClientes", .CveFlujoPagosClientes, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CveFlujoPagosProv", .CveFlujoPagosProv, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CMBanco", .CMBanco, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CMRefBancaria", .CMRefBancaria, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CMDirectorio", .CMDirectorio, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CMResponseWaitTime", CStr(.CMResponseWaitTime), FieldType.fieldInteger))

                        list.Add(New CLS_FieldValues("CxCContabilizaCtasOrden", .CxCContabilizaCtasOrden, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CtaClienteOrden", .CtaClienteOrden, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CtaDevengarOrden", .CtaDevengarOrden, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CtaBancoOrden", .CtaBancoOrden, FieldType.fieldString))

                        list.Add(New CLS_FieldValues("CtaChequeraDefault", CStr(.CtaChequeraDefault), FieldType.fieldInteger))
                        list.Add(New CLS_FieldValues("BlockAutomaticPolicies", CStr(.BlockAutomaticPolicies), FieldType.fieldLong))

                    End With
                    ' The helper receives only the book name, the list and the inherited
                    ' ConnectionString; Nothing fills the third argument, as it does in Update.
                    Return Functions.InsertinBook("eConfigGral", list, Nothing, Me.ConnectionString)
                End With
            Else
                ' This is raised inside the Try, so the caller sees it with the prefix added:
                ' "CLS_ConfigGralDAL.Insert: No recibí el parámetro de Recepción de Documento."
                Throw New Exception("No recibí el parámetro de Recepción de Documento.")
            End If
        Catch ex As Exception
            ' The prefix names the class and method, so the source of an error can be told from
            ' the message alone; only the message survives the rethrow below.
            Dim Message As String = String.Format("CLS_ConfigGralDAL.Insert: {0}", ex.Message)
            ' Each failure is written to standard output before the rethrow, so a console host
            ' shows it even if a caller later swallows the exception.
            Console.WriteLine(Message)
            ' The new Exception carries only the text. The caught exception's type, stack trace
            ' and any InnerException are not attached, so callers can only catch the general
            ' Exception type from this method.
            Throw New Exception(Message)
        End Try
    End Function
    ''' <summary>
    ''' Writes the entity's current values to the eConfigGral record for its Id and returns the
    ''' Int32 that UpdateinBook gives back. A Nothing argument is handled as in Insert, but with its
    ''' own message and prefix.
    ''' </summary>
    Public Overloads Function Update(ByVal EntityObject As CLS_GeneralConfigInfo) As Int32

        Try
            If EntityObject IsNot Nothing Then
                With EntityObject
                    Dim list As New List(Of CLS_FieldValues)
                    With EntityObject
                        ' num_doc is the one column that Insert does not send. It carries Id as
                        ' text, and the same Id is passed again to UpdateinBook as its own
                        ' argument. For Id 7, the list holds num_doc "7" and UpdateinBook also
                        ' receives 7.
                        list.Add(New CLS_FieldValues("num_doc", CStr(.Id), FieldType.fieldInteger))
                        list.Add(New CLS_FieldValues("AfectaIVAenChequesCxP", .AfectaIVAenChequesCxP, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("AfectaIVAenPagosCxC", .AfectaIVAenPagosCxC, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("ctaEquivContpaqCLIENTES", .ctaEquivContpaqCLIENTES, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("ctaEquivContpaqPROVEED", .ctaEquivContpaqPROVEED, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaDescuento", .CveCtaDescuento, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaGastoGeneral", .CveCtaGastoGeneral, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIngresoPolizaApertura", .CveCtaIngresoPolizaApertura, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaISH", .CveCtaISH, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaISR", .CveCtaISR, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIva0", .CveCtaIva0, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIva11", .CveCtaIva11, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIva16", .CveCtaIva16, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIvaXacreeditable", .CveCtaIvaAcreeditable, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIvaExento", .CveCtaIvaExento, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIvaTrasladado16", .CveCtaIvaTrasladado16, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaIvaXacreeditar", .CveCtaIvaXacreeditar, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaMayorClientes", .CveCtaMayorClientes, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaMayorProdcts", .CveCtaMayorProdcts, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaMayorProveedores", .CveCtaMayorProveedores, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaPagoPolizaApertura", .CveCtaPagoPolizaApertura, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveCtaPropinaFront", .CveCtaPropinaFront, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("CveFiltroFacturasAPolizas", .CveFiltroFacturasAPolizas, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("FiltraFacturasAPolizas", .FiltraFacturasAPolizas, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("FolioPolizaApertura", CStr(.FolioPolizaApertura), FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("idProyectoCompras", .idProyectoCompras, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("idProyectoDalvatix", .idProyectoDalvatix, FieldType.fieldInteger))
                        list.Add(New CLS_FieldValues("idProyectoGuardata", .idProyectoGuardata, FieldType.fieldInteger))
                        list.Add(New CLS_FieldValues("IsCuentaEquivalencia", CStr(.IsCuentaEquivalencia), FieldType.fieldLong))

                        list.Add(New CLS_FieldValues("lFuncionamientoPantallaDOS", .lFuncionamientoPantallaDOS, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("lValidarUsuariosConectados", .lValidarUsuariosConectados, FieldType.fieldBoolean))
                        list.Add(New CLS_FieldValues("ResponsableCXC", .ResponsableCXC, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CuentasOmitir", .CuentasOmitir, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CveCtaAjuste", .CveCtaAjuste, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CveCtaImpDerecho", .CveCtaImpDerecho, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CveCtaUtilidadUSD", .CveCtaUtilidadUSD, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CveCtaPerdidaUSD", .CveCtaPerdidaUSD, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CveFlujoPagosClientes", .CveFlujoPagosClientes, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CveFlujoPagosProv", .CveFlujoPagosProv, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CMBanco", .CMBanco, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CMRefBancaria", .CMRefBancaria, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CMDirectorio", .CMDirectorio, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CMResponseWaitTime", CStr(.CMResponseWaitTime), FieldType.fieldInteger))

                        list.Add(New CLS_FieldValues("CxCContabilizaCtasOrden", .CxCContabilizaCtasOrden, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CtaClienteOrden", .CtaClienteOrden, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CtaDevengarOrden", .CtaDevengarOrden, FieldType.fieldString))
                        list.Add(New CLS_FieldValues("CtaBancoOrden", .CtaBancoOrden, FieldType.fieldString))

                        list.Add(New CLS_FieldValues("CtaChequeraDefault", CStr(.CtaChequeraDefault), FieldType.fieldInteger))
                        list.Add(New CLS_FieldValues("BlockAutomaticPolicies", CStr(.BlockAutomaticPolicies), FieldType.fieldLong))

                    End With
                    ' The call has the same shape as in Insert, with the Id added between the
                    ' Nothing argument and the ConnectionString.
                    Return Functions.UpdateinBook("eConfigGral", list, Nothing, .Id, Me.ConnectionString)
                End With
            Else
                ' This is caught below and rethrown as "CLS_ConfigGeneral.Update: No recibí el
                ' parámetro de Configuración General."
                Throw New Exception("No recibí el parámetro de Configuración General.")
            End If
        Catch ex As Exception
            ' To find errors from this method in the output, search for the prefix
            ' "CLS_ConfigGeneral.Update".
            Dim Message As String = String.Format("CLS_ConfigGeneral.Update: {0}", ex.Message)
            Console.WriteLine(Message)
            ' As in Insert, only the prefixed message reaches the caller.
            Throw New Exception(Message)
        End Try
    End Function
#End Region

#Region " Metodos "

#End Region

End Class
End Namespace
