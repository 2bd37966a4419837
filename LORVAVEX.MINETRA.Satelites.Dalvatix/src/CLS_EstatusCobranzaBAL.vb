' Business layer for the collection-status catalog. Insert, Update, row-to-entity mapping, help
' verification and default installation each forward directly to the one CLS_EstatusCobranzaDAL
' instance created in the constructor. ConnectionString reads and writes that instance's setting.
' The class's own logic is GetEstatusCobranzaBookStructure, which describes the catalog book and
' its two-field template for registration.
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Public Class CLS_EstatusCobranzaBAL

    Private m_EstatusCobranzaDAL As CLS_EstatusCobranzaDAL

    Public Const BookName As String = "Estatus Cobranza"
    Public Const TemplateVersion As String = "4.4.0.8"

    ''' <summary>
    ''' Set this before any data call, because every method below forwards to the same data-layer
    ''' object that holds this setting.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            Return m_EstatusCobranzaDAL.ConnectionString
        End Get
        Set(value As String)
            m_EstatusCobranzaDAL.ConnectionString = value
        End Set
    End Property

    Public Sub New()
        m_EstatusCobranzaDAL = New CLS_EstatusCobranzaDAL
    End Sub

    ''' <summary>
    ''' Insert and Update return whatever the data layer returns, with no checks here.
    ''' </summary>
    Public Function Insert(ByVal EstatusCobranzaInfo As CLS_EstatusCobranzaInfo) As Integer
        Return m_EstatusCobranzaDAL.Insert(EstatusCobranzaInfo)
    End Function

    Public Function Update(ByVal EstatusCobranzaInfo As CLS_EstatusCobranzaInfo) As Integer
        Return m_EstatusCobranzaDAL.Update(EstatusCobranzaInfo)
    End Function

    Public Function GetentityObject(ByVal Row As System.Data.DataRow) As CLS_EstatusCobranzaInfo
        Return m_EstatusCobranzaDAL.GetentityObject(Row)
    End Function

    ''' <summary>
    ''' This list overload is private, so callers outside the class only see the single-row
    ''' overload.
    ''' </summary>
    Private Function GetentityObject() As List(Of CLS_EstatusCobranzaInfo)
        Return m_EstatusCobranzaDAL.GetentityObject()
    End Function

    Public Function VerifyEstatusCobranzaHelp() As Integer
        Return m_EstatusCobranzaDAL.VerifyEstatusCobranzaHelp()
    End Function

    ''' <summary>
    ''' Whether defaults already exist and how they are written is decided entirely by the data
    ''' layer; this returns its result.
    ''' </summary>
    Public Function InstallDefaultValues() As Boolean
        Return m_EstatusCobranzaDAL.InstallDefaultValues()
    End Function

    ''' <summary>
    ''' Builds the definition used for module registration: folio counters starting at 1, last user
    ''' from the global logged-in user, active status, IsForModule set with ModuleName read from the
    ''' project resources, and a template named after BookName at TemplateVersion.
    ''' </summary>
    Public Function GetEstatusCobranzaBookStructure(_AssemblyName As String) As CLS_BookStructure
        Try
            Dim _Description As String = "Book deayuda."
            Dim _BookInfo As New CLS_BookInfo

            With _BookInfo
                .ActualFolio = 1
                .InitialFolio = 1
                .LastUser = gUsuario.Login
                .Name = BookName
                .Description = "Catalogo de estatus de la cobranza"
                .IsForModule = True
                .ModuleName = My.Resources.AssemblyName
                .Status = CLS_BookInfo.eStatus.Active
            End With

            Dim _BookTemplateFieldCollection As New CLS_Template_Field_Collection

            ' Both fields are mandatory TEXTO fields, 500 characters long and 500 wide, stacked at
            ' X 0 with Y 20 and 40; they share tab index 5 and set no BaseField.
            Dim _BookTemplateField As New CLS_Template_Fields
            With _BookTemplateField
                .Coord_X = 0
                .Coord_Y = 20
                .Description = "Nombre :"
                .Documentation = "Nombre del estatus"
                .FieldName = "Name"
                .FieldType = "TEXTO"
                .isMandatory = True
                .Length = 500
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 5
                .Width = 500
            End With
            _BookTemplateFieldCollection.Add(_BookTemplateField)

            _BookTemplateField = New CLS_Template_Fields
            With _BookTemplateField
                .Coord_X = 0
                .Coord_Y = 40
                .Description = "Descripcion :"
                .Documentation = "Descripción del estatus de la cobranza."
                .FieldName = "Description"
                .FieldType = "TEXTO"
                .isMandatory = True
                .Length = 500
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"
                .TabIndex = 5
                .Width = 500
            End With
            _BookTemplateFieldCollection.Add(_BookTemplateField)

            Dim _BookTemplate As New CLS_Template
            With _BookTemplate
                .Description = _BookInfo.Name
                .Fields = _BookTemplateFieldCollection
                .Version = TemplateVersion
            End With

            Return New CLS_BookStructure(_AssemblyName, _BookInfo, _Description, _BookTemplate)
        Catch ex As Exception
            ' Errors are written to the console and then rethrown as a new exception carrying this
            ' prefixed message.
            Dim strMsg As String = ("eFact.GetPrintTemplateBookStructure(): " & ex.Message)
            Console.WriteLine(strMsg)
            Throw New Exception(strMsg)
        End Try
    End Function

End Class
