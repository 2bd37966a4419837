' Holds one payment-instruction record in which every field, including RequestedExecutionDate and
' CurrencyTransactionAmount, is kept as an unparsed String. FieldNames gives the column name for
' each property. Apart from Id, which pairs with "num_doc", each constant's value equals its
' property's name.
Namespace EntityObjects
Public Class CLS_PrivemexMT101Info
    Public Class FieldNames
        Public Const Id As String = "num_doc"
        Public Const HeaderFile As String = "HeaderFile"
        Public Const SenderReference As String = "SenderReference"
        Public Const MessageIndex As String = "MessageIndex"
        Public Const CustomerOrdering As String = "CustomerOrdering"
        ''' <summary>
        ''' Names such as CustomrName, AcountWithInstitution and RemitanceInformation are spelled
        ''' identically in the constant, its value and the property. Any rename has to change all
        ''' three together to keep the pairing.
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
    Public Property Id As Integer
    Public Property HeaderFile As String
    Public Property SenderReference As String
    Public Property MessageIndex As String
    Public Property CustomerOrdering As String
    Public Property CustomrName As String
    Public Property AccountServicingInstitution As String
    ''' <summary>
    ''' The date and the amount stay as text, so this class does no parsing or validation of them.
    ''' </summary>
    Public Property RequestedExecutionDate As String
    Public Property TransactionReference As String
    Public Property CurrencyTransactionAmount As String
    Public Property AcountWithInstitution As String
    Public Property BeneficiaryAccount As String
    Public Property BeneficiaryName As String
    Public Property RemitanceInformation As String
    Public Property RegulatoryReporting As String
    Public Property DetailsOfCharges As String
End Class
End Namespace
