' Defines the eBook named eFact_ConfigPAC, which stores PAC connection settings and credentials,
' and gives access to its data. GetBookStructure pairs the book's header information with the
' field template built by GetFieldCollectionStructure, which gives the eBook layer what it needs
' to describe the book. DefaultValue opens that same book by name and seeds it with a first row.
' All reads go through CLS_ConfiguracionPacDAO, either for the whole configuration or for the
' document id.
Namespace BusinessLayer

    ''' <summary>
    ''' Almacena parámetros de configuración y credenciales del PAC.
    ''' </summary>
    Public Class CLS_ConfiguracionPacBAL

        ''' <summary>
        ''' Shared by GetBookStructure, as book name and template description, and by DefaultValue,
        ''' to open the dataset; renaming it changes which book both of them address.
        ''' </summary>
        Public Const BookName As String = "eFact_ConfigPAC"
        ''' <summary>
        ''' Replaced by a new DAO on every GetConfiguracionPAC call, so it only ever holds the
        ''' instance from the latest call.
        ''' </summary>
        Private m_ConfigurationPacDAO As DataLayer.CLS_ConfiguracionPacDAO

        ''' <summary>
        ''' Returns whatever the DAO reads; nothing is cached here.
        ''' </summary>
        Public Function GetConfiguracionPAC() As EntityObjects.CLS_ConfiguracionPacInfo
            m_ConfigurationPacDAO = New DataLayer.CLS_ConfiguracionPacDAO
            Return m_ConfigurationPacDAO.GetConfiguracionPAC
        End Function

        ''' <summary>
        ''' Obtiene la estructura física del eBook.
        ''' </summary>
        Public Shared Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure

            Try
                Dim lstrDescription As String = "Book para almacenar la configuración y credenciales del PAC"
                Dim lcsBookInfo As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
                Dim lcsTemplateBal As CoreFoundation.eBook.BusinessLayer.CLS_Template

                ' Folios start at 1 and currently stand at 1. The last user is the globally
                ' logged-in user, and the book starts with status Alta.
                With lcsBookInfo
                    .ActualFolio = 1
                    .InitialFolio = 1
                    .LastUser = PROCNASA.GLOBAL.gUsuario.Login
                    .Name = BookName
                    .Description = "Configuración PAC"
                    .Status = CoreFoundation.eBook.EntityObjects.CLS_BookInfo.eStatus.Alta
                End With

                lcsTemplateBal = New CoreFoundation.eBook.BusinessLayer.CLS_Template
                With lcsTemplateBal
                    .Description = BookName
                    .Fields = GetFieldCollectionStructure()
                End With

                ' The caller's assembly name, the book info, the description and the field
                ' template are combined into the returned structure.
                Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, lcsBookInfo, lstrDescription, lcsTemplateBal)

            Catch exc As Exception
                ' Errors are written to the console and rethrown with the class and method name as
                ' prefix; only the message text is carried over.
                Dim strMsg As String = String.Format("CLS_ConfiguracionPacBAL.GetBookStructure: {0}", exc.Message)
                Console.WriteLine(strMsg)
                Throw New Exception(strMsg)
            End Try

        End Function

        ''' <summary>
        ''' Builds the seven header fields (section "E") of the book in display order. They sit in
        ''' one column at X = 5, each 20 units below the previous one (Y = 25, 45, … 145). TabIndex
        ''' rises by 5, from 5 to 35. A new field should continue both sequences to keep the layout
        ''' and tab order consistent. Only UsuarioPAC and PasswordPAC are mandatory.
        ''' </summary>
        Public Shared Function GetFieldCollectionStructure() As CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection

            Try
                Dim lcsFieldsCollectionBal As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
                Dim lcsFields As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                ' Each block creates a new field object, fills it through With and adds it to the
                ' collection before the next block starts.
                lcsFields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With lcsFields
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "Usuario [PAC]"
                    .Documentation = "Establece el Usuario para conexion con PAC."
                    .FieldName = "UsuarioPAC"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 5
                End With
                lcsFieldsCollectionBal.Add(lcsFields)

                lcsFields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With lcsFields
                    .Coord_X = 5
                    .Coord_Y = 45
                    .DefaultValue = ""
                    .Description = "Contraseña [PAC]"
                    .Documentation = "Establece la contraseña para la conexion con PAC."
                    .FieldName = "PasswordPAC"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 10
                End With
                lcsFieldsCollectionBal.Add(lcsFields)

                ' The three emisor fields (RFC, name and email) are optional and hidden from the
                ' form.
                lcsFields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With lcsFields
                    .Coord_X = 5
                    .Coord_Y = 65
                    .DefaultValue = ""
                    .Description = "Emisor RFC [PAC]"
                    .Documentation = "Indica el RFC del emisor ante el PAC."
                    .FieldName = "EmisorRfc"
                    .FieldType = "TEXTO"
                    .isMandatory = False
                    .Length = 50
                    .Hide = True
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                End With
                lcsFieldsCollectionBal.Add(lcsFields)

                lcsFields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With lcsFields
                    .Coord_X = 5
                    .Coord_Y = 85
                    .DefaultValue = ""
                    .Description = "Emisor Nombre [PAC]"
                    .Documentation = "Indica el Nombre del emisor ante el PAC."
                    .FieldName = "EmisorNombre"
                    .FieldType = "TEXTO"
                    .isMandatory = False
                    ' Name and email allow 250 characters and a 300-wide control, unlike the
                    ' 50-character fields above.
                    .Length = 250
                    .Hide = True
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 20
                    .Width = 300
                End With
                lcsFieldsCollectionBal.Add(lcsFields)

                lcsFields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With lcsFields
                    .Coord_X = 5
                    .Coord_Y = 105
                    .DefaultValue = ""
                    .Description = "Emisor Email [PAC]"
                    .Documentation = "Indica el Email del emisor ante el PAC."
                    .FieldName = "EmisorEmail"
                    .FieldType = "TEXTO"
                    .isMandatory = False
                    .Length = 250
                    .Hide = True
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 25
                    .Width = 300
                End With
                lcsFieldsCollectionBal.Add(lcsFields)

                ' IsRegistered is a NUMERO field. Its DefaultValue is first set to "" and then to
                ' 0 further down, and the later assignment is the one that stays.
                lcsFields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With lcsFields
                    .Coord_X = 5
                    .Coord_Y = 125
                    .DefaultValue = ""
                    .Description = "IsRegistered [PAC]"
                    .Documentation = "Indica si el Emisor esta registrado ante el PAC."
                    .FieldName = "IsRegistered"
                    .FieldType = "NUMERO"
                    .isMandatory = False
                    .Hide = True
                    .DefaultValue = 0
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 30
                End With
                lcsFieldsCollectionBal.Add(lcsFields)

                ' UltimaConsulta is visible (Hide = False), optional and 30 characters long. Its
                ' default ends as Nothing after the empty string set first.
                lcsFields = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With lcsFields
                    .Coord_X = 5
                    .Coord_Y = 145
                    .DefaultValue = ""
                    .Description = "LastConsultPen"
                    .Documentation = "Almacena la última consulta de Cancelaciones Pendientes Cancelanet."
                    .FieldName = "UltimaConsulta"
                    .FieldType = "TEXTO"
                    .isMandatory = False
                    .Length = 30
                    .Hide = False
                    .DefaultValue = Nothing
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 35
                    .Width = 300
                End With
                lcsFieldsCollectionBal.Add(lcsFields)

                Return lcsFieldsCollectionBal

            Catch exc As Exception
                Dim strMsg As String = String.Format("CLS_ConfiguracionPacBAL.GetFieldCollection: {0}", exc.Message)
                Console.WriteLine(strMsg)
                Throw New Exception(strMsg)
            End Try

        End Function

        ''' <summary>
        ''' Passes straight through to the DAO's GetDocumentId, using a new DAO on each call.
        ''' </summary>
        Public Function GetDocumentId() As Integer

            Dim lcsDao As New DataLayer.CLS_ConfiguracionPacDAO
            Dim lintDocumentId As Integer = lcsDao.GetDocumentId
            Return lintDocumentId
        End Function


        ''' <summary>
        ''' Instala los valores por defecto
        ''' </summary>
        Public Shared Sub DefaultValue()

            ' Opens the book's data by BookName. A seed row is written only while the header table
            ' has no rows, so calls after the first successful one add nothing.
            Dim ldstDataset As New CoreFoundation.eBook.BusinessLayer.CLS_BookDataset(BookName)
            If Not ldstDataset Is Nothing AndAlso ldstDataset.HeaderTable.Rows.Count = 0 Then
                ' Only the user and password columns of the new row are set; the other columns
                ' keep their column defaults, and Update persists the row.
                Dim lcrNew As DataRow = ldstDataset.HeaderTable.NewRow
                lcrNew("UsuarioPAC") = "AAA010101AAA.DEMO"
                lcrNew("PasswordPAC") = "<PAC_PASSWORD>"
                ldstDataset.HeaderTable.Rows.Add(lcrNew)
                ldstDataset.Update()
            End If

        End Sub

    End Class

End Namespace
