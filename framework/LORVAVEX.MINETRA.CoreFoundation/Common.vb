' LORVAVEX.MINETRA.CoreFoundation: field values, field kinds and plain SQL access (written from the callers).

Namespace eBOOK.DataLayer
    Public Module ModEnums
        ''' <summary>How a value is stored in a book column. The callers name the same kinds in
        ''' several ways; each name is kept. (VB names are case-insensitive, so names that differ only
        ''' by case, e.g. Numerico/NUMERICO, exist once.)</summary>
        Public Enum FieldType
            [String] = 0 : Text = 0 : Texto = 0 : fieldString = 0 : ftAlpha = 0 : eFTString = 0 : stringType = 0
            StringObject = 0 : StringField = 0 : CF_STRING = 0 : ftString = 0 : typeString = 0 : eString = 0
            Varchar = 0 : Alfanumeric = 0 : Cadena = 0 : CARACTERES = 0 : Normal = 0 : Ninguno = 0
            Memo = 0 : ftTextW = 0 : LookUp = 0 : CampoLigado = 0
            Numeric = 1 : Number = 1 : Numero = 1 : NUMERICO = 1 : NumericObject = 1 : CF_NUMERIC = 1
            ftNumeric = 1 : numericType = 1 : typeNumeric = 1 : NumericField = 1 : [DECIMAL] = 1
            Money = 1 : eFTCurrency = 1 : ftFormula = 1
            NUMERIC_INT = 2 : eInt = 2 : fieldInteger = 2 : eFTInteger = 2 : [Integer] = 2 : fieldLong = 2 : ftSmallInt = 2
            Key = 2 : ftKey = 2 : PrimaryKey = 2 : CampoLlave = 2 : Clave = 2
            Fecha = 3 : [Date] = 3 : DateTime = 3 : eFTDate = 3 : typeDatetime = 3 : SmallDateTime = 3
            ftDate = 3 : eDate = 3 : DateHour = 3 : CF_DATE = 3
            fieldBoolean = 4 : typeBoolean = 4 : SINO = 4 : SI_NO = 4 : Bool = 4
        End Enum
    End Module
End Namespace

Namespace eBook.BusinessLayer
    Public Module Mod_Enums
        Public Enum eSectionType
            Cabecera = 0
            Detalle = 1
        End Enum
    End Module
End Namespace

Namespace Common.DataLayer
    ''' <summary>One column value of a book document: name, value and how it is stored.</summary>
    Public Class CLS_FieldValues
        Public Property FieldName As String
        Public Property FieldValue As Object
        Public Property Type As eBOOK.DataLayer.ModEnums.FieldType

        Public Sub New(ByVal fieldName As String, ByVal fieldValue As Object, Optional ByVal type As eBOOK.DataLayer.ModEnums.FieldType = eBOOK.DataLayer.ModEnums.FieldType.String)
            Me.FieldName = fieldName : Me.FieldValue = fieldValue : Me.Type = type
        End Sub

        ''' <summary>The value as the column takes it (empty numbers and dates become NULL).</summary>
        Friend Function DbValue() As Object
            Dim v As Object = FieldValue
            If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
            If TypeOf v Is [Enum] Then v = Convert.ToInt64(v)
            If TypeOf v Is Date Then Return v
            Select Case Type
                Case eBOOK.DataLayer.ModEnums.FieldType.Numeric
                    If TypeOf v Is Boolean Then Return If(CBool(v), 1D, 0D)
                    If String.IsNullOrWhiteSpace(v.ToString()) Then Return DBNull.Value
                    Return CDec(v)
                Case eBOOK.DataLayer.ModEnums.FieldType.NUMERIC_INT
                    If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
                    If String.IsNullOrWhiteSpace(v.ToString()) Then Return DBNull.Value
                    Return CLng(v)
                Case eBOOK.DataLayer.ModEnums.FieldType.Fecha
                    If String.IsNullOrWhiteSpace(v.ToString()) Then Return DBNull.Value
                    Return CDate(v)
                Case eBOOK.DataLayer.ModEnums.FieldType.SINO
                    If TypeOf v Is Boolean Then Return If(CBool(v), "S", "N")
                    Return v.ToString()
                Case Else
                    Return If(TypeOf v Is String, v, v.ToString())
            End Select
        End Function
    End Class
End Namespace

Namespace Common.DataLayer.DataAccess.SQL
    ''' <summary>Disconnected SQL access: the caller's statement runs as written.</summary>
    Public Class SQLDisconectedSchema
        Public Shared Function ExecuteDatatable(ByVal sql As String, Optional ByVal connectionString As String = "", Optional ByVal timeoutSeconds As Integer = 30) As DataTable
            Return Db.Table(connectionString, sql)
        End Function
        Public Shared Function ExecuteNonQuery(ByVal sql As String, Optional ByVal connectionString As String = "", Optional ByVal timeoutSeconds As Integer = 30) As Integer
            Return Db.Run(connectionString, sql, New Object() {}, Function(c) c.ExecuteNonQuery(), timeoutSeconds)
        End Function
    End Class
End Namespace

' Namespaces that C# callers import without using a type of them (C# needs them to exist).
Namespace EntityLayer
    Friend Class NamespaceMarker
    End Class
End Namespace
Namespace View
    Friend Class NamespaceMarker
    End Class
End Namespace
Namespace Core
    Friend Class NamespaceMarker
    End Class
End Namespace
