' Specializes the inherited addenda processing for one addenda type. ParseAddendaXml takes the
' template XML held in AddendaInfo.Addenda and fetches a DataSet through GetDataForAddenda. It
' fills the template through PaserXmlChilds and a series of ParseXmlTable calls, then stores the
' result in both AddendaXml and Addenda. MergeCfdAndAddenda runs the base merge first and then
' rewrites a namespace declaration inside CFDXML.
Imports System.Xml

Namespace BusinessLayer.Addendas
    Public Class CLS_AddendaEnertekBAL
        Inherits CLS_AddendaBAL

        Public Const AddendaTypeCode As String = "Enertek"

        'Para el caso de Schneider debemos de actualizar el schemaLocation del Comprobante
        Public Overrides Sub MergeCfdAndAddenda(ByVal CfdInfo As CFDLib.Entities.CfdEntity, ByVal Addenda As CLS_AddendaInfo)
            ' The base merge runs first, so the declaration replaced below is looked for in the
            ' already merged XML.
            MyBase.MergeCfdAndAddenda(CfdInfo, Addenda)
            ' Plain text replacement: the exact declaration string is found and an
            ' xsi:schemaLocation attribute is appended right after it; if the text differs in
            ' quotes or spacing, CFDXML stays unchanged.
            CfdInfo.CFDXML = CfdInfo.CFDXML.Replace("xmlns:ecfd=""http://www.southconsulting.com/schemas/strict""", "xmlns:ecfd=""http://www.southconsulting.com/schemas/strict"" xsi:schemaLocation=""http://www.southconsulting.com/schemas/strict http://www.southconsulting.com/schemas/strict/ecfd.xsd""")

        End Sub

        ''' <summary>
        ''' AddendaInfo.Addenda is read as the template and then overwritten with the filled result,
        ''' so a second call starts from the output of the first.
        ''' </summary>
        Public Overrides Sub ParseAddendaXml(ByVal CfdInfo As CFDLib.Entities.CfdEntity, ByVal OperacionInfo As CLS_OperacionInfo, ByVal AddendaInfo As CLS_AddendaInfo)
            Try
                Dim Configuracion As XmlDocument
                Dim Raiz As XmlNode
                Dim FacturaDS As DataSet

                FacturaDS = GetDataForAddenda(CfdInfo, OperacionInfo, AddendaInfo)

                Configuracion = New XmlDocument

                Try
                    'Cargamos el archivo con la configuracion. 
                    Configuracion.LoadXml(AddendaInfo.Addenda)
                Catch ex As Exception
                    ' A load failure is rethrown with its error message and the full configuration
                    ' text, each on its own line.
                    Throw New Exception(String.Format("No pudo cargarse el archivo de configuracion. {0}El error: {1}{0}La configuracion: {2}", vbNewLine, ex.Message, AddendaInfo.Addenda))
                End Try


                'Buscamos el Nodo Raiz
                Raiz = Configuracion.DocumentElement

                'Procesamos los nodos hijos directos de la raiz (LISTA DE NODOS)
                PaserXmlChilds(Raiz, FacturaDS)

                ' Each call pairs a node name in the template with a table name in FacturaDS; the
                ' calls run in the order listed, after the root's direct children have been
                ' processed.
                ParseXmlTable(Raiz, FacturaDS, "ORDERS", "Orders")

                ParseXmlTable(Raiz, FacturaDS, "DETAILS_CODEGROUPED", "Details_CodeGrouped")

                ParseXmlTable(Raiz, FacturaDS, "DETAILS", "Details")

                ParseXmlTable(Raiz, FacturaDS, "DETAILS", "Details")

                ParseXmlTable(Raiz, FacturaDS, "AddendaDetail", "AddendaDetail")

                AddendaInfo.AddendaXml = Configuracion

                'Salvamos el addendaXML hacia la cadena de addenda
                Dim stringWriter As New System.IO.StringWriter
                Dim xmlTextWriter As System.Xml.XmlWriter = New System.Xml.XmlTextWriter(stringWriter)

                Configuracion.WriteTo(xmlTextWriter)

                AddendaInfo.Addenda = stringWriter.ToString()

            Catch ex As Exception
                Throw ex
            End Try
        End Sub

    End Class
End Namespace
