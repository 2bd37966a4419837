' Holds the fields of one MT940 statement message as strings, plus an Integer Id, with a
' FieldNames class of matching keys. Balances, statement number and the statement line are stored
' as raw text with no parsing. Amounts, dates or debit/credit marks inside them are only read by
' the code that consumes these objects. Setters accept any value, and every key constant except Id
' matches its property name.
Namespace EntityObjects

    Public Class CLS_PrivemexMT940Info

#Region "Declaraciones"

        Private _Id As Integer
        ''' <summary>
        ''' HeaderFile keeps the message header as one string, apart from the statement fields.
        ''' </summary>
        Private _HeaderFile As String
        Private _TransactionReferenceNumber As String
        Private _RelatedReference As String
        Private _AccountIdentification As String
        ''' <summary>
        ''' StatementNumber is kept as text, so any number and page parts it contains are not
        ''' separated or checked here.
        ''' </summary>
        Private _StatementNumber As String
        ''' <summary>
        ''' OpeningBalance is raw text, so nothing checks its sign, currency or amount against
        ''' ClosingBalance.
        ''' </summary>
        Private _OpeningBalance As String
        ''' <summary>
        ''' StatementLine is one String, so a single object carries one statement-line value. How
        ''' several lines are kept is decided by the code that builds these objects.
        ''' </summary>
        Private _StatementLine As String
        Private _OrderingCustomer As String
        ''' <summary>
        ''' ClosingBalance is not derived from the opening balance and the lines; it stores whatever
        ''' text is assigned.
        ''' </summary>
        Private _ClosingBalance As String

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

        Public Property TransactionReferenceNumber() As String
            Get
                Return _TransactionReferenceNumber
            End Get
            Set(ByVal value As String)
                _TransactionReferenceNumber = value
            End Set
        End Property

        Public Property RelatedReference() As String
            Get
                Return _RelatedReference
            End Get
            Set(ByVal value As String)
                _RelatedReference = value
            End Set
        End Property

        Public Property AccountIdentification() As String
            Get
                Return _AccountIdentification
            End Get
            Set(ByVal value As String)
                _AccountIdentification = value
            End Set
        End Property

        Public Property StatementNumber() As String
            Get
                Return _StatementNumber
            End Get
            Set(ByVal value As String)
                _StatementNumber = value
            End Set
        End Property

        Public Property OpeningBalance() As String
            Get
                Return _OpeningBalance
            End Get
            Set(ByVal value As String)
                _OpeningBalance = value
            End Set
        End Property

        Public Property StatementLine() As String
            Get
                Return _StatementLine
            End Get
            Set(ByVal value As String)
                _StatementLine = value
            End Set
        End Property

        Public Property OrderingCustomer() As String
            Get
                Return _OrderingCustomer
            End Get
            Set(ByVal value As String)
                _OrderingCustomer = value
            End Set
        End Property

        Public Property ClosingBalance() As String
            Get
                Return _ClosingBalance
            End Get
            Set(ByVal value As String)
                _ClosingBalance = value
            End Set
        End Property

#End Region

#Region "Auxiliares"

        ''' <summary>
        ''' Enumera los nombres de los campos de la entidad
        ''' </summary>
        Public Class FieldNames
            ''' <summary>
            ''' Id maps to num_doc, matching the Id key of the other entity classes.
            ''' </summary>
            Public Const Id As String = "num_doc"
            Public Const HeaderFile As String = "HeaderFile"
            Public Const TransactionReferenceNumber As String = "TransactionReferenceNumber"
            Public Const RelatedReference As String = "RelatedReference"
            Public Const AccountIdentification As String = "AccountIdentification"
            Public Const StatementNumber As String = "StatementNumber"
            Public Const OpeningBalance As String = "OpeningBalance"
            Public Const StatementLine As String = "StatementLine"
            Public Const OrderingCustomer As String = "OrderingCustomer"
            Public Const ClosingBalance As String = "ClosingBalance"
        End Class

#End Region

    End Class

End Namespace
