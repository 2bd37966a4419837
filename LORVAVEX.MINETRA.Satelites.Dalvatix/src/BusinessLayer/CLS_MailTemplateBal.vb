' Wraps CLS_MailTemplateDAO with save and lookup calls for email templates, and with setup of the
' book that stores them. Save inserts or updates by Id, while the Get methods and
' UpdateReceptorEmail delegate directly. The Book region checks for the book, creates it only
' once, and then has the DAO check its fields. GetEmailBookStructure describes a separate internal
' configuration book with SMTP server, sender, address, subject and body fields. The
' ConnectionString set here reaches m_MailDAO and the CLS_Book checks, but CheckFields creates its
' own DAO.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace BusinessLayer
    Public Class CLS_MailTemplateBAL
        Private m_MailDAO As CLS_MailTemplateDAO
        Public Const TemplateVersion As String = "3.6.6.8"
        ''' <summary>
        ''' Passes straight through to m_MailDAO, which New creates, so it can be set right after
        ''' construction.
        ''' </summary>
        Public Property ConnectionString() As String
            Get
                Return m_MailDAO.ConnectionString
            End Get
            Set(ByVal Value As String)
                m_MailDAO.ConnectionString = Value
            End Set
        End Property
        Public Sub New()
            m_MailDAO = New CLS_MailTemplateDAO
        End Sub
#Region " Book templates functions "
        ''' <summary>
        ''' An Id of 0 marks a new template, and the DAO's Insert result is returned. Any other Id
        ''' is updated and echoed back. A null template throws inside the Try, so its own Catch
        ''' rewraps it and the caller sees "CLS_MailTemplateBAL.Save: No recibí los parámetros
        ''' necesarios para ejecutar esta función."
        ''' </summary>
        Public Function Save(ByVal EmailTemplate As CLS_MailTemplateInfo) As Integer
            Try
                If EmailTemplate Is Nothing = False Then
                    If EmailTemplate.Id = 0 Then
                        Return m_MailDAO.Insert(EmailTemplate)
                    Else
                        Dim lResult As Integer = m_MailDAO.Update(EmailTemplate)
                        Return EmailTemplate.Id
                    End If
                Else
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                Dim tmp_Mensaje As String = String.Format("CLS_MailTemplateBAL.Save: {0}", ex.Message)
                Console.WriteLine(tmp_Mensaje)
                Throw New System.Exception(tmp_Mensaje)
            End Try
        End Function
        Public Function GetMailTemplateByTipoComprobante(TipoInfo As CLS_TipoComprobanteInfo) As CLS_MailTemplateInfo
            Return m_MailDAO.GetMailTemplateByTipoComprobante(TipoInfo)
        End Function
        Public Function GetMailTemplatesByOperationType(ByVal OperationType As String) As List(Of CLS_MailTemplateInfo)
            Return m_MailDAO.GetMailTemplatesByOperationType(OperationType)
        End Function
        Public Function GetMailTemplates() As List(Of CLS_MailTemplateInfo)
            Return m_MailDAO.GetMailTemplates()
        End Function
        Public Function UpdateReceptorEmail(ByVal Email As String) As Integer
            Return m_MailDAO.UpdateReceptorEmail(Email)
        End Function
#End Region

#Region "Book"
        ''' <summary>
        ''' ResultValue starts as True and is And-ed with either True or False, so the result always
        ''' equals what ChkifBookExists returned.
        ''' </summary>
        Public Function CheckIfBookExists() As Boolean
            Dim TrueValue As Boolean = True
            Dim FalseValue As Boolean = False
            Try
                Dim ResultValue As Boolean = True
                Dim bookname As String = String.Format("{0}", CLS_MailTemplateDAO.BookName)
                Dim bl As New CLS_Book With {.ConnectionString = ConnectionString}
                If bl.ChkifBookExists(bookname) Then
                    ResultValue = ResultValue And TrueValue
                Else
                    ResultValue = ResultValue And FalseValue
                End If
                Return ResultValue
            Catch ex As Exception
                ' Rethrows the same exception object without adding a prefix, unlike Save.
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Creates the book only when ChkifBookExists says it is missing. When the book already
        ''' exists, the If body is skipped and the function returns 0, the Integer default.
        ''' CheckFields runs only when creation returns a positive value, so fields are checked on a
        ''' newly created book. The book description and the other arguments go to
        ''' MOD_Funciones.CreateBook as given.
        ''' </summary>
        Public Function CreateBook() As Integer
            Try
                Dim bookname As String = String.Format("{0}", CLS_MailTemplateDAO.BookName)
                Dim bl As New CLS_Book With {.ConnectionString = ConnectionString()}
                If Not bl.ChkifBookExists(bookname) Then
                    Dim lResult As Integer = MOD_Funciones.CreateBook(bookname, "Plantillas de correo", True, False, 370, ConnectionString)
                    If lResult > 0 Then
                        m_MailDAO.CheckFields()
                    End If
                    Return lResult
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Uses a newly built DAO rather than m_MailDAO, and returns its result unchanged.
        ''' </summary>
        Public Function CheckFields() As Integer
            Try
                Dim result As Integer
                Dim BookName As String = String.Format("{0}", CLS_MailTemplateDAO.BookName)
                Dim CoreMail As New CLS_MailTemplateDAO
                result = CoreMail.CheckFields()
                Return result
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Shared and holds no instance state. The whole check is done by the DAO's shared method.
        ''' </summary>
        Public Shared Sub VerifyDefaultTemplatesCfg()
            CLS_MailTemplateDAO.VerifyDefaultTemplatesCfg()
        End Sub
#End Region

#Region "BookStructure"
        ''' <summary>
        ''' Describes the internal book "eFact_EmailCfg", whose folio counters start at 1 and whose
        ''' LastUser is the global logged-in user. Its six mandatory fields stack vertically, with
        ''' Coord_Y running from 5 to 105 in steps of 20. TabIndex runs from 0 to 25 in steps of 5
        ''' in the same order, and the template's description is the book's name.
        ''' </summary>
        Public Function GetEmailBookStructure(ByVal _AssemblyName As String) As CLS_BookStructure
            Try
                Dim _description As String = "Book para almacenar los datos de las series y los folios."
                Dim _idbook As CLS_BookInfo = New CLS_BookInfo
                With _idbook
                    .ActualFolio = 1
                    .InitialFolio = 1
                    .LastUser = PROCNASA.GLOBAL.gUsuario.Login
                    .Name = "eFact_EmailCfg"
                    .Description = "Configuracion [Email]"
                    .Status = CLS_BookInfo.eStatus.Activo
                    .IsInternalBook = True
                End With
                Dim _fieldcollection As CLS_Template_Field_Collection = New CLS_Template_Field_Collection
                Dim _field As CLS_Template_Fields = New CLS_Template_Fields
                With _field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "Tipo Operacion"
                    .Documentation = "Operation Type"
                    .FieldName = "OperationType"
                    ' OperationType is the only numeric field here, and the only one given the
                    ' Letter "A".
                    .FieldType = "NUMERO"
                    .isMandatory = True
                    .Length = 20
                    .Letter = "A"
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 0
                    .Width = 112
                End With
                _fieldcollection.Add(_field)
                _field = New CLS_Template_Fields
                With _field
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "Servidor [Smtp]"
                    .Documentation = "SmtpServer"
                    .FieldName = "SmtpServer"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 150
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 5
                    .Width = 112
                End With
                _fieldcollection.Add(_field)
                _field = New CLS_Template_Fields
                With _field
                    .Coord_X = 5
                    .Coord_Y = 45
                    .Description = "Remitente"
                    .Documentation = "Display Name"
                    .FieldName = "DisplayName"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 10
                    .Width = 112
                End With
                _fieldcollection.Add(_field)

                _field = New CLS_Template_Fields
                With _field
                    .Coord_X = 5
                    .Coord_Y = 65
                    .Description = "Email"
                    .Documentation = "Email"
                    .FieldName = "Email"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 150
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 15
                    .Width = 112
                End With
                _fieldcollection.Add(_field)

                _field = New CLS_Template_Fields
                With _field
                    .Coord_X = 5
                    .Coord_Y = 85
                    .Description = "Asunto"
                    .Documentation = "Subject"
                    .FieldName = "Subject"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 20
                    .Width = 112
                End With
                _fieldcollection.Add(_field)

                _field = New CLS_Template_Fields
                With _field
                    .Coord_X = 5
                    .Coord_Y = 105
                    .Description = "Cuerpo"
                    .Documentation = "Body"
                    .FieldName = "Body"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    ' The body allows 4000 characters, far more than the 100 to 150 allowed for
                    ' the other text fields.
                    .Length = 4000
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 25
                    .Width = 112
                End With
                _fieldcollection.Add(_field)

                Dim _template As New CLS_Template
                With _template
                    .Description = _idbook.Name
                    .Fields = _fieldcollection
                End With
                Return New CLS_BookStructure(_AssemblyName, _idbook, _description, _template)
            Catch ex As Exception
                ' The message prefix is "eFact.GetEmailBookStructure", not the class name, so log
                ' searches need that text.
                Dim _mensaje As String = "eFact.GetEmailBookStructure: " + ex.Message
                Console.WriteLine(_mensaje)
                Throw New Exception(_mensaje)
            End Try
        End Function
#End Region

    End Class
End Namespace
