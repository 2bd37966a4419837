' The CFDI library's handler of stamped CFDIs (written from its callers): reading attributes, cancelling and
' status through the PAC/SAT stand-in in stubs/Pac (each provider name takes the caller's credentials).
Imports System.Xml

Namespace Bussines
    ''' <summary>
    ''' Public methods per provider funnel into three shared helpers (Cancel, Status and Respond),
    ''' each a thin call to Pac.PacService. The provider name only decides which helper runs and
    ''' what label the result carries.
    ''' </summary>
    Public Class FacturaHandler
        Public Class CfdiStatusInfo
            Public Property UUID As String = ""
            Public Property Estado As String = ""
            Public Property EsCancelable As String = ""
            Public Property EstatusCancelacion As String = ""
            ''' <summary>
            ''' Fecha defaults to the moment the object is created; the helpers below replace it
            ''' with the date the service returned.
            ''' </summary>
            Public Property Fecha As Date = Now
            Public Property AcuseXml As String = ""
            ''' <summary>Same as Estado (Vigente, Cancelado, No Encontrado).</summary>
            Public Property Estatus As String = ""
            ''' <summary>The provider that answered (an ePSECFDI name).</summary>
            Public Property PAC As String = ""
            ''' <summary>SAT cancellation code: 0 cancelled, 903 not cancelled.</summary>
            Public Property ExtraValue As String = ""
        End Class

        ''' <summary>Value of an attribute of the root (case-insensitive name, e.g. "version"/"Version"), "" when absent.</summary>
        Public Function GetDocumentAttribute(ByVal xmlDoc As XmlDocument, ByVal name As String) As String
            ' Compares the LocalName, so a prefixed attribute matches on its local part. The first
            ' match in document order wins. A document without a root element has a Nothing
            ' DocumentElement, and reading its Attributes then throws.
            For Each a As XmlAttribute In xmlDoc.DocumentElement.Attributes
                If String.Equals(a.LocalName, name, StringComparison.OrdinalIgnoreCase) Then Return a.Value
            Next
            Return ""
        End Function

        ''' <summary>
        ''' The only precondition is a non-empty user, standing for configured credentials. The
        ''' service's answer goes both to the ByRef resultado and to the return value, so callers
        ''' may use either.
        ''' </summary>
        Private Shared Function Cancel(user As String, rfc As String, uuids As IEnumerable(Of String), ByRef resultado As String) As String
            If String.IsNullOrEmpty(user) Then Throw New Exception("No se han configurado credenciales de conexión [PAC].")
            resultado = Pac.PacService.Cancel(rfc, uuids)
            Return resultado
        End Function

        ''' <summary>
        ''' Delegates straight to Cancel with the user, the RFC and the UUID array.
        ''' </summary>
        Public Function EdicomCancelaCFDI(user As String, password As String, rfc As String, uuids As String(), pfx As Byte(), pfxPassword As String, ByRef resultado As String) As String
            Return Cancel(user, rfc, uuids, resultado)
        End Function

        ''' <summary>
        ''' Same path as the previous cancel wrapper; only the public name differs.
        ''' </summary>
        Public Function InvoiceOneCancelaCFDI(user As String, password As String, rfc As String, uuids As String(), pfx As Byte(), pfxPassword As String, ByRef resultado As String) As String
            Return Cancel(user, rfc, uuids, resultado)
        End Function

        Public Function ComercioDigitalCancelaCFDI33(produccion As Boolean, formato As String, rfc As String, uuid As String, keyPassword As String, key64 As String, cer64 As String,
                                                     emailEmisor As String, emailContacto As String, ByRef resultado As String) As String
            ' Requires both the Base64 key and certificate before anything else. It then passes
            ' rfc as the user, so the credential check passes whenever rfc is non-empty. The
            ' single uuid is wrapped in a one-element array.
            If String.IsNullOrEmpty(key64) OrElse String.IsNullOrEmpty(cer64) Then Throw New Exception("Faltan el certificado o la llave para cancelar.")
            Return Cancel(rfc, rfc, {uuid}, resultado)
        End Function

        ''' <summary>
        ''' pacName is copied to PAC to label the answer. ExtraValue is "0" only when Estado is
        ''' exactly "Cancelado" (the comparison is case-sensitive); every other state, "Vigente" or
        ''' "No Encontrado" included, gives "903".
        ''' </summary>
        Private Shared Function Status(rfcEmisor As String, rfcReceptor As String, uuid As String, Optional pacName As String = "") As CfdiStatusInfo
            Dim s = Pac.PacService.Status(rfcEmisor, rfcReceptor, uuid)
            Return New CfdiStatusInfo With {.UUID = s.UUID, .Estado = s.Estado, .Estatus = s.Estado, .EsCancelable = s.EsCancelable, .EstatusCancelacion = s.EstatusCancelacion,
                .Fecha = s.Fecha, .PAC = pacName, .ExtraValue = If(s.Estado = "Cancelado", "0", "903")}
        End Function

        Public Function EdicomConsultaCFDI(produccion As Boolean, user As String, password As String, rfcEmisor As String, rfcReceptor As String, uuid As String, total As Double) As CfdiStatusInfo
            ' A status query labelled "EdicomConsulta"; only the two RFCs and the uuid reach
            ' Status.
            Return Status(rfcEmisor, rfcReceptor, uuid, "EdicomConsulta")
        End Function

        Public Function InvoiceOneConsultaCFDI(produccion As Boolean, user As String, password As String, uuid As String, rfcEmisor As String, rfcReceptor As String, total As Double) As CfdiStatusInfo
            ' Same query as the previous method, labelled "InvoiceOneConsulta". The uuid comes
            ' before the RFCs in this signature, but it is passed to Status in the same order.
            Return Status(rfcEmisor, rfcReceptor, uuid, "InvoiceOneConsulta")
        End Function
        ''' <summary>Status query of the Comercio Digital PAC (CFDI 3.3).</summary>
        Public Function ComercioDigitalCancelaCFDI33(produccion As Boolean, user As String, password As String, formato As String, rfcEmisor As String, uuid As String, keyPassword As String,
                                                     key64 As String, cer64 As String, emailEmisor As String, emailReceptor As String, rfcReceptor As String, total As Double, tipoComprobante As String) As CfdiStatusInfo
            ' This overload differs from the cancel method of the same name by its parameter list,
            ' so the arguments a caller passes choose between cancelling and querying.
            Return Status(rfcEmisor, rfcReceptor, uuid, "PACCOMERCIODIGITAL33")
        End Function

        ''' <summary>UUIDs issued to rfc whose cancellation awaits rfc's answer.</summary>
        Public Function InvoiceOneCancelacionesPendientesPorResponder(produccion As Boolean, user As String, password As String, rfc As String) As List(Of String)
            ' Same credential check as Cancel, then returns the service's list of pending UUIDs
            ' for rfc unchanged.
            If String.IsNullOrEmpty(user) Then Throw New Exception("No se han configurado credenciales de conexión [PAC].")
            Return Pac.PacService.Pending(rfc)
        End Function

        Public Function InvoiceOneAceptaCancelacion(produccion As Boolean, user As String, password As String, rfc As String, uuids As String(), pfx As Byte(), pfxPassword As String) As List(Of CfdiStatusInfo)
            ' Accepts the cancellation of every given UUID through Respond with accept True.
            Return Respond(user, rfc, uuids, True)
        End Function

        Public Function InvoiceOneRechazaCancelacion(produccion As Boolean, user As String, password As String, rfc As String, uuids As String(), pfx As Byte(), pfxPassword As String) As List(Of CfdiStatusInfo)
            ' Rejects the cancellation through the same Respond path with accept False.
            Return Respond(user, rfc, uuids, False)
        End Function

        Private Shared Function Respond(user As String, rfc As String, uuids As String(), accept As Boolean) As List(Of CfdiStatusInfo)
            If String.IsNullOrEmpty(user) Then Throw New Exception("No se han configurado credenciales de conexión [PAC].")
            ' Maps each answer one to one. EsCancelable and ExtraValue are not copied, so they
            ' keep their "" defaults, and PAC is always "InvoiceOne".
            Return Pac.PacService.Respond(rfc, uuids, accept).Select(Function(s) New CfdiStatusInfo With {.UUID = s.UUID, .Estado = s.Estado, .Estatus = s.Estado, .EstatusCancelacion = s.EstatusCancelacion, .Fecha = s.Fecha, .PAC = "InvoiceOne"}).ToList()
        End Function
    End Class
End Namespace
