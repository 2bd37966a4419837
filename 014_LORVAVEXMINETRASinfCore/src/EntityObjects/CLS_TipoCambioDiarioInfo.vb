' Stores one daily exchange rate, a date and a Double rate, as plain properties. FieldNames has
' keys for both but no Id key.
Namespace EntityObjects

    Public Class CLS_TipoCambioDiarioInfo

        ''' <summary>
        ''' This field defaults to DateTime.MinValue and the rate defaults to 0 until both are set.
        ''' </summary>
        Private m_FechaTipoDeCambio As DateTime
        Public Property FechaTipoDeCambio() As DateTime
            Get
                Return Me.m_FechaTipoDeCambio
            End Get
            Set(ByVal value As DateTime)
                Me.m_FechaTipoDeCambio = value
            End Set
        End Property

        Private m_TipoDeCambio As Double
        Public Property TipoDeCambio() As Double
            Get
                Return Me.m_TipoDeCambio
            End Get
            Set(ByVal value As Double)
                Me.m_TipoDeCambio = value
            End Set
        End Property

        Public Class FieldNames

            Public Const FechaTipoDeCambio As String = "FechaTipoDeCambio"
            Public Const TipoDeCambio As String = "TipoDeCambio"
        End Class
    End Class
End Namespace
