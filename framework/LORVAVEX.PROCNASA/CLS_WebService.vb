' Stand-in for the missing LORVAVEX.PROCNASA framework: a plain SOAP 1.1 client (HTTP POST of an envelope).
Imports System.IO
Imports System.Net
Imports System.Text

Namespace LORVAVEX.PROCNASA.BusinessLayer
    Public Class CLS_WebService
        ''' <summary>
        ''' One instance posts to one endpoint URL; Invoke builds the envelope and sends it for each
        ''' call.
        ''' </summary>
        Public Class SOAP
            Private ReadOnly mUrl As String

            Public Sub New(ByVal url As String)
                mUrl = url
            End Sub

            Public Class WsRequestInfo
                Public Property SoapAction As String = ""
                Public Property MethodName As String = ""
                ''' <summary>Parameter name → XML content (sent as written, so it may hold CDATA).</summary>
                Public Property Params As Dictionary(Of String, String)
            End Class

            Public Class WsExceptionInfo
                Public Property Status As String = ""
                Public Property Message As String = ""
            End Class

            Public Class WsResponseInfo
                Public Property ResponseString As String = ""
                Public Property ResponseExceptionInfo As WsExceptionInfo
            End Class

            ''' <summary>Posts the method call (namespace: the SOAPAction's scheme and host, e.g. http://tempuri.org/) and returns the reply body.</summary>
            Public Function Invoke(ByVal request As WsRequestInfo) As WsResponseInfo
                ' The namespace keeps only the scheme, host and port of the SOAPAction plus "/",
                ' so an action with path /Svc/GetData yields the host root. A SOAPAction that is
                ' not an absolute URI throws here, outside the Try.
                Dim ns = New Uri(request.SoapAction).GetLeftPart(UriPartial.Authority) & "/"
                Dim body As New StringBuilder()
                body.Append("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>")
                body.AppendFormat("<{0} xmlns=""{1}"">", request.MethodName, ns)
                If request.Params IsNot Nothing Then
                    For Each p In request.Params
                        ' Each entry becomes a child element of the method element, named by its
                        ' key.
                        body.AppendFormat("<{0}>{1}</{0}>", p.Key, p.Value)
                    Next
                End If
                body.AppendFormat("</{0}></soap:Body></soap:Envelope>", request.MethodName)

                Dim result As New WsResponseInfo()
                ' The query string is dropped before posting, so "svc.asmx?WSDL" posts to
                ' "svc.asmx".
                Dim http = CType(WebRequest.Create(mUrl.Split("?"c)(0)), HttpWebRequest)
                http.Method = "POST"
                http.ContentType = "text/xml; charset=utf-8"
                ' SOAP 1.1 expects the SOAPAction header value in double quotes.
                http.Headers.Add("SOAPAction", """" & request.SoapAction & """")
                Dim bytes = Encoding.UTF8.GetBytes(body.ToString())
                Try
                    Using s = http.GetRequestStream()
                        s.Write(bytes, 0, bytes.Length)
                    End Using
                    Using resp = http.GetResponse(), sr As New StreamReader(resp.GetResponseStream())
                        result.ResponseString = sr.ReadToEnd()
                    End Using
                Catch ex As WebException
                    ' Only WebException is caught; other failures propagate to the caller.
                    result.ResponseExceptionInfo = New WsExceptionInfo With {.Status = ex.Status.ToString(), .Message = ex.Message}
                    ' A server that answers with an error status, such as a SOAP fault, still has
                    ' its body read into ResponseString. Callers must test ResponseExceptionInfo
                    ' rather than an empty string.
                    If ex.Response IsNot Nothing Then
                        Using sr As New StreamReader(ex.Response.GetResponseStream())
                            result.ResponseString = sr.ReadToEnd()
                        End Using
                    End If
                End Try
                ' On success ResponseExceptionInfo stays Nothing.
                Return result
            End Function
        End Class
    End Class
End Namespace
