' Holds the fields of one MT101 payment-request message as strings, plus an Integer Id, with a
' FieldNames class of matching keys. Every message field, including the execution date and the
' currency-and-amount value, is kept as unparsed text. Any date or number handling therefore
' happens in the code that builds or reads these objects. Setters accept any value, so field
' lengths and formats are not enforced here. Several property names carry unusual spellings, and
' their FieldNames constants repeat the same spellings, so the two must be renamed together.
Namespace EntityObjects

    Public Class CLS_PrivemexMT101Info

#Region "Declaraciones"

        Private _Id As Integer
        ''' <summary>
        ''' HeaderFile holds the message header as one string, separate from the body fields below.
        ''' </summary>
        Private _HeaderFile As String
        Private _SenderReference As String
        ''' <summary>
        ''' MessageIndex is text, not a number, so it is not checked for sequence or range.
        ''' </summary>
        Private _MessageIndex As String
        Private _CustomerOrdering As String
        ''' <summary>
        ''' The name is spelled CustomrName, and its key constant uses the same spelling. A caller
        ''' that expects CustomerName will not find it.
        ''' </summary>
        Private _CustomrName As String
        Private _AccountServicingInstitution As String
        ''' <summary>
        ''' The requested execution date is kept as a String. No date conversion or validity check
        ''' happens here, so any format the caller supplies is kept as is.
        ''' </summary>
        Private _RequestedExecutionDate As String
        Private _TransactionReference As String
        ''' <summary>
        ''' Currency and amount are held together in one String. A caller that needs a numeric
        ''' amount must split and parse it, and nothing here checks the decimal separator.
        ''' </summary>
        Private _CurrencyTransactionAmount As String
        ''' <summary>
        ''' AcountWithInstitution keeps this spelling in both the property and its key constant.
        ''' </summary>
        Private _AcountWithInstitution As String
        Private _BeneficiaryAccount As String
        Private _BeneficiaryName As String
        ''' <summary>
        ''' RemitanceInformation keeps this spelling in both the property and its key constant.
        ''' </summary>
        Private _RemitanceInformation As String
        Private _RegulatoryReporting As String
        ''' <summary>
        ''' DetailsOfCharges is free text; the allowed charge codes are not listed or checked in
        ''' this class.
        ''' </summary>
        Private _DetailsOfCharges As String

#End Region

#Region "Propiedades"

        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Public Property HeaderFile() As String
            Get
                Return _HeaderFile
            End Get
            Set(ByVal value As String)
                _HeaderFile = value
            End Set
        End Property

        Public Property SenderReference() As String
            Get
                Return _SenderReference
            End Get
            Set(ByVal value As String)
                _SenderReference = value
            End Set
        End Property

        Public Property MessageIndex() As String
            Get
                Return _MessageIndex
            End Get
            Set(ByVal value As String)
                _MessageIndex = value
            End Set
        End Property

        Public Property CustomerOrdering() As String
            Get
                Return _CustomerOrdering
            End Get
            Set(ByVal value As String)
                _CustomerOrdering = value
            End Set
        End Property

        Public Property CustomrName() As String
            Get
                Return _CustomrName
            End Get
            Set(ByVal value As String)
                _CustomrName = value
            End Set
        End Property

        Public Property AccountServicingInstitution() As String
            Get
                Return _AccountServicingInstitution
            End Get
            Set(ByVal value As String)
                _AccountServicingInstitution = value
            End Set
        End Property

        Public Property RequestedExecutionDate() As String
            Get
                Return _RequestedExecutionDate
            End Get
            Set(ByVal value As String)
                _RequestedExecutionDate = value
            End Set
        End Property

        Public Property TransactionReference() As String
            Get
                Return _TransactionReference
            End Get
            Set(ByVal value As String)
                _TransactionReference = value
            End Set
        End Property

        Public Property CurrencyTransactionAmount() As String
            Get
                Return _CurrencyTransactionAmount
            End Get
            Set(ByVal value As String)
                _CurrencyTransactionAmount = value
            End Set
        End Property

        Public Property AcountWithInstitution() As String
            Get
                Return _AcountWithInstitution
            End Get
            Set(ByVal value As String)
                _AcountWithInstitution = value
            End Set
        End Property

        Public Property BeneficiaryAccount() As String
            Get
                Return _BeneficiaryAccount
            End Get
            Set(ByVal value As String)
                _BeneficiaryAccount = value
            End Set
        End Property

        Public Property BeneficiaryName() As String
            Get
                Return _BeneficiaryName
            End Get
            Set(ByVal value As String)
                _BeneficiaryName = value
            End Set
        End Property

        Public Property RemitanceInformation() As String
            Get
                Return _RemitanceInformation
            End Get
            Set(ByVal value As String)
                _RemitanceInformation = value
            End Set
        End Property

        Public Property RegulatoryReporting() As String
            Get
                Return _RegulatoryReporting
            End Get
            Set(ByVal value As String)
                _RegulatoryReporting = value
            End Set
        End Property

        Public Property DetailsOfCharges() As String
            Get
                Return _DetailsOfCharges
            End Get
            Set(ByVal value As String)
                _DetailsOfCharges = value
            End Set
        End Property

#End Region

#Region "Auxiliares"

        ''' <summary>
        ''' Enumera los nombres de los campos de la entidad
        ''' </summary>
        Public Class FieldNames
            ''' <summary>
            ''' Id maps to num_doc rather than to its property name, matching the other entity
            ''' classes. Every other constant below equals its property name exactly, misspellings
            ''' included.
            ''' </summary>
            Public Const Id As String = "num_doc"
            Public Const HeaderFile As String = "HeaderFile"
            Public Const SenderReference As String = "SenderReference"
            Public Const MessageIndex As String = "MessageIndex"
            Public Const CustomerOrdering As String = "CustomerOrdering"
            ''' <summary>
            ''' This value must match the property spelling so that lookups by key and by property
            ''' name agree.
            ''' </summary>
            Public Const CustomrName As String = "CustomrName"
            Public Const AccountServicingInstitution As String = "AccountServicingInstitution"
            Public Const RequestedExecutionDate As String = "RequestedExecutionDate"
            Public Const TransactionReference As String = "TransactionReference"
            Public Const CurrencyTransactionAmount As String = "CurrencyTransactionAmount"
            Public Const AcountWithInstitution As String = "AcountWithInstitution"
            Public Const BeneficiaryAccount As String = "BeneficiaryAccount"
            Public Const BeneficiaryName As String = "BeneficiaryName"
            Public Const RemitanceInformation As String = "RemitanceInformation"
            Public Const RegulatoryReporting As String = "RegulatoryReporting"
            Public Const DetailsOfCharges As String = "DetailsOfCharges"
        End Class

#End Region

    End Class

End Namespace
