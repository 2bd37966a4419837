' Stand-in for the eFacturas class CLS_Invoices (no copy in the repository): xFEC580010 only declares a field of it.
Public Class CLS_Invoices
End Class
