' Holds one statement record as unparsed Strings beside an integer Id: header, references,
' account, statement number, opening balance, a statement line and closing balance. FieldNames
' gives the paired column names; Id pairs with "num_doc" and every other constant equals its
' property name.
Namespace EntityObjects
Public Class CLS_PrivemexMT940Info
    Public Class FieldNames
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
    Public Property Id As Integer
    Public Property HeaderFile As String
    Public Property TransactionReferenceNumber As String
    Public Property RelatedReference As String
    Public Property AccountIdentification As String
    Public Property StatementNumber As String
    ''' <summary>
    ''' Balances are kept as text, so comparing or summing them needs parsing first.
    ''' </summary>
    Public Property OpeningBalance As String
    Public Property StatementLine As String
    Public Property OrderingCustomer As String
    Public Property ClosingBalance As String
End Class
End Namespace
