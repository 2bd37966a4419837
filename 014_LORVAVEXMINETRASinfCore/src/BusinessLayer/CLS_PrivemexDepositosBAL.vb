' Describes a deposits book for the eBook framework and passes deposit reads, saves and queries
' through to a deposits data layer. One DAL instance is created in the constructor and held in a
' protected field. The connection string lives on that instance, and every data call uses it.
' GetBookStructure puts the book info, the template version and the field list from the shared
' GetTemplateFields into one CLS_BookStructure. The save methods pick insert or update from the
' entity's Id before calling the DAL.
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports System.Reflection
Imports LORVAVEX.MINETRA.CoreFoundation

Namespace BusinessLayer
''' <summary>
''' Business wrapper over CLS_PrivemexDepositosDAL. Every public method delegates to the DAL. On
''' failure it throws a new Exception carrying only the original message, usually prefixed with the
''' method name, so the original exception type and stack trace are not kept.
''' </summary>
Public Class CLS_PrivemexDepositosBAL

    ''' <summary>
    ''' Copied into the template's Version in GetBookStructure, so every structure built by this
    ''' class reports this value.
    ''' </summary>
    Public Const TemplateVersion As String = "1.0.0.4"
    ''' <summary>
    ''' Used three ways in GetBookStructure: as the book info Name, as the template Description, and
    ''' inside the structure name "Book ePrivemexDepositos".
    ''' </summary>
    Public Const BookName As String = "ePrivemexDepositos"
    ''' <summary>
    ''' Assigned once in New and read by every data method and by ConnectionString. Derived classes
    ''' can see it because it is Protected, so replacing it changes where all calls go.
    ''' </summary>
    Protected m_PrivemexReportesDepositos_DAL As CLS_PrivemexDepositosDAL

    ''' <summary>
    ''' Has no storage of its own: the getter and setter go straight to the DAL instance. A value
    ''' set here is therefore the one that DAL uses for every later call made through this object.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return m_PrivemexReportesDepositos_DAL.ConnectionString
        End Get
        Set(ByVal value As String)
            m_PrivemexReportesDepositos_DAL.ConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the DAL before any property or method can run. ConnectionString dereferences the
    ''' field without a null check, so this ordering is what keeps it usable.
    ''' </summary>
    Public Sub New()
        m_PrivemexReportesDepositos_DAL = New CLS_PrivemexDepositosDAL
    End Sub

#Region "eBook"

    ''' <summary>
    ''' Assembles the book description from three parts: a CLS_BookInfo, a CLS_Template, and the
    ''' structure name. AssemblyName is passed through unchanged. On any failure the message is
    ''' written to the console and thrown again with a "GetBookStructure: " prefix.
    ''' </summary>
    Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
        Try
            ' With BookName = "ePrivemexDepositos", Name becomes "Book ePrivemexDepositos".
            Dim Name As String = String.Format("Book {0}", BookName)
            Dim info = New CLS_BookInfo
            With info
                .Name = BookName
                .Description = "Depósitos"
                ' The book is always created as Active. No other status is chosen here.
                .Status = CLS_BookInfo.eStatus.Active
            End With
            Dim template As New CLS_Template

            With template
                .Version = TemplateVersion
                .Description = BookName
                ' Calls the shared builder, so each structure gets a newly built field collection
                ' rather than one shared between calls.
                .Fields = GetTemplateFields()
            End With

            Return New CLS_BookStructure(AssemblyName, info, Name, template)

        Catch ex As Exception
            Dim Message As String = String.Format("GetBookStructure: {0}", ex.Message)
            ' The console write happens before the throw, so the prefixed message is printed even
            ' if the caller later handles the exception.
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns a new collection of field definitions in Add order. Header fields (SectionType "E")
    ''' sit in three columns at X = 5, 305 and 605, with rows mostly 21 apart starting at Y = 5.
    ''' Detail fields (SectionType "D") form a single row at Y = 0.
    ''' </summary>
    Public Shared Function GetTemplateFields() As CLS_Template_Field_Collection
        Dim templateFields = New CLS_Template_Field_Collection
        ' The variable is reused for every field, but a new CLS_Template_Fields is assigned before
        ' each With block.
        Dim templateField = New CLS_Template_Fields

        With templateField
            .Description = "Clave liquidación"
            .SectionType = "E"
            .FieldType = "CLAVE"
            .FieldName = "ClaveLiquidacion"
            .Coord_X = 5
            .Coord_Y = 5
            .Width = 112
        End With
        templateFields.Add(templateField)

        ' Creating a new instance here, rather than editing the one just added, keeps the previous
        ' entry's values from being overwritten.
        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Clave moneda"
            .SectionType = "E"
            .FieldType = "CLAVE"
            .TabIndex = 4
            .FieldName = "ClaveMoneda"
            .Coord_X = 5
            .Coord_Y = 26
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Moneda (Descr.)"
            .SectionType = "E"
            .FieldType = "TEXTO"
            ' Length is set only on TEXTO fields in the header. CLAVE, FECHA, SINO and NUMERO
            ' header fields leave it at its default.
            .Length = 20
            .TabIndex = 8
            .FieldName = "MonedaDescripcion"
            .Coord_X = 5
            .Coord_Y = 47
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Nombre del cliente"
            .SectionType = "E"
            .FieldType = "TEXTO"
            .Length = 255
            .TabIndex = 12
            .FieldName = "NombreCliente"
            .Coord_X = 5
            .Coord_Y = 68
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Número de contrato"
            .SectionType = "E"
            .FieldType = "TEXTO"
            .Length = 20
            .TabIndex = 16
            .FieldName = "NumeroContrato"
            .Coord_X = 5
            .Coord_Y = 89
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Sucursal"
            .SectionType = "E"
            .FieldType = "TEXTO"
            .Length = 255
            .TabIndex = 20
            .FieldName = "SucursalContrato"
            .Coord_X = 5
            .Coord_Y = 110
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Fecha"
            .SectionType = "E"
            .FieldType = "FECHA"
            .TabIndex = 24
            .FieldName = "Fecha"
            .Coord_X = 5
            .Coord_Y = 131
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Hora"
            .SectionType = "E"
            .FieldType = "FECHA"
            .TabIndex = 28
            .FieldName = "Hora"
            ' Both Fecha and Hora use FieldType "FECHA". This flag is the only property that marks
            ' this one as a time field.
            .HourType = True
            .Coord_X = 5
            .Coord_Y = 153
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Saldado"
            .SectionType = "E"
            .FieldType = "SINO"
            .TabIndex = 30
            ' Letter is set only on this SINO field and on the header NUMERO fields. The header
            ' fields take the letters E, A, B, C and D.
            .Letter = "E"
            .FieldName = "Saldado"
            .Coord_X = 5
            .Coord_Y = 174
            .Width = 112
        End With
        templateFields.Add(templateField)

        'Columna 2
        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Depositante"
            .SectionType = "E"
            .FieldType = "TEXTO"
            .Length = 255
            .TabIndex = 32
            .FieldName = "NombreDepositante"
            ' The second column moves X from 5 to 305 and starts again at Y = 5. Its TabIndex
            ' continues upward from the first column, at 32.
            .Coord_X = 305
            .Coord_Y = 5
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Alias"
            .SectionType = "E"
            .FieldType = "NUMERO"
            .TabIndex = 36
            .Letter = "A"
            .FieldName = "AliasDepositante"
            .Coord_X = 305
            .Coord_Y = 26
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Id del empleado"
            .SectionType = "E"
            .FieldType = "NUMERO"
            .TabIndex = 40
            .Letter = "B"
            .FieldName = "EmpleadoId"
            .Coord_X = 305
            .Coord_Y = 47
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "CLABE (Depositante)"
            .SectionType = "E"
            .FieldType = "CLAVE"
            .TabIndex = 44
            .FieldName = "CLABEDepositante"
            .Coord_X = 305
            .Coord_Y = 68
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Correo"
            .SectionType = "E"
            .FieldType = "TEXTO"
            .Length = 255
            .TabIndex = 48
            .FieldName = "CorreoDepositante"
            .Coord_X = 305
            .Coord_Y = 89
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Monto depositado"
            .SectionType = "E"
            .FieldType = "NUMERO"
            .TabIndex = 52
            .Letter = "C"
            .FieldName = "MontoDepositado"
            .Coord_X = 305
            .Coord_Y = 110
            .Width = 112
        End With
        templateFields.Add(templateField)

        'Columna 3
        templateField = New CLS_Template_Fields
        With templateField
            .Description = "CLABE (Contrato)"
            .SectionType = "E"
            .FieldType = "CLAVE"
            .TabIndex = 56
            .FieldName = "CLABEContrato"
            ' The third column moves X to 605 and again restarts at Y = 5.
            .Coord_X = 605
            .Coord_Y = 5
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Empresa"
            .SectionType = "E"
            .FieldType = "TEXTO"
            .Length = 255
            .TabIndex = 60
            .FieldName = "Empresa"
            .Coord_X = 605
            .Coord_Y = 26
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Monto recibido"
            .SectionType = "E"
            .FieldType = "NUMERO"
            .TabIndex = 64
            .Letter = "D"
            .FieldName = "MontoRecibido"
            .Coord_X = 605
            .Coord_Y = 47
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Banco receptor"
            .SectionType = "E"
            .FieldType = "TEXTO"
            .Length = 255
            .TabIndex = 68
            .FieldName = "BancoReceptor"
            .Coord_X = 605
            .Coord_Y = 68
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "UUID"
            ' Detail fields all use Y = 0, so the row's order comes only from Coord_X.
            .SectionType = "D"
            .FieldType = "TEXTO"
            .Length = 255
            .TabIndex = 72
            .FieldName = "UUID"
            .Coord_X = 0
            .Coord_Y = 0
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "FolioSeries"
            .SectionType = "D"
            .FieldType = "TEXTO"
            .Length = 255
            .TabIndex = 76
            .FieldName = "FolioSeries"
            ' Each detail X is the previous X plus the Width of 112, so the columns sit edge to
            ' edge. For example, 0 + 112 = 112, and the last field is at 10 × 112 = 1120.
            .Coord_X = 112
            .Coord_Y = 0
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "FolioNumber"
            .SectionType = "D"
            .FieldType = "NUMERO"
            .Length = 255
            .TabIndex = 80
            .FieldName = "FolioNumber"
            .Coord_X = 224
            .Coord_Y = 0
            .Width = 112
        End With
        templateFields.Add(templateField)


        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Fecha"
            .SectionType = "D"
            .FieldType = "FECHA"
            .Length = 255
            .TabIndex = 84
            .FieldName = "InvoiceDate"
            .Coord_X = 336
            .Coord_Y = 0
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Moneda"
            .SectionType = "D"
            .FieldType = "TEXTO"
            .Length = 255
            .TabIndex = 88
            .FieldName = "Moneda"
            .Coord_X = 448
            .Coord_Y = 0
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Paridad"
            .SectionType = "D"
            .FieldType = "NUMERO"
            .Length = 255
            .TabIndex = 92
            .FieldName = "Paridad"
            .Coord_X = 560
            .Coord_Y = 0
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "ImpSaldoAnt"
            .SectionType = "D"
            .FieldType = "NUMERO"
            .Length = 255
            .TabIndex = 96
            .FieldName = "ImpSaldoAnt"
            .Coord_X = 672
            .Coord_Y = 0
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Subtotal"
            .SectionType = "D"
            .FieldType = "NUMERO"
            .Length = 255
            .TabIndex = 100
            .FieldName = "Subtotal"
            .Coord_X = 784
            .Coord_Y = 0
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "Total"
            .SectionType = "D"
            .FieldType = "NUMERO"
            .Length = 255
            .TabIndex = 104
            .FieldName = "Total"
            .Coord_X = 896
            .Coord_Y = 0
            .Width = 112
        End With
        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "ImpPagado"
            .SectionType = "D"
            .FieldType = "NUMERO"
            .Length = 255
            .TabIndex = 108
            .FieldName = "ImpPagado"
            .Coord_X = 1008
            .Coord_Y = 0
            .Width = 112
        End With

        templateFields.Add(templateField)

        templateField = New CLS_Template_Fields
        With templateField
            .Description = "SaldoActual"
            .SectionType = "D"
            .FieldType = "NUMERO"
            .Length = 255
            .TabIndex = 112
            .FieldName = "SaldoActual"
            .Coord_X = 1120
            .Coord_Y = 0
            .Width = 112
        End With

        templateFields.Add(templateField)


        ' The caller gets the fields in the order they were added: the three header columns first,
        ' then the detail row from left to right.
        Return templateFields
    End Function
#End Region

#Region "CRUD"

    ''' <summary>
    ''' Loads one record by Id from the DAL. Failures are thrown again with a "GetEntityObject: "
    ''' prefix.
    ''' </summary>
    Public Function GetEntityObject(ByVal Id As Integer) As CLS_PrivemexDepositosInfo
        Try
            Return Me.m_PrivemexReportesDepositos_DAL.GetEntityObject(Id)
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns the list produced by the DAL's parameterless GetEntityObject. Unlike the other
    ''' overloads, a failure keeps only the original message, with no method-name prefix.
    ''' </summary>
    Public Function GetEntityObject() As List(Of CLS_PrivemexDepositosInfo)
        Try
            Return Me.m_PrivemexReportesDepositos_DAL.GetEntityObject
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Converts a DataRow that the caller already has, using the DAL's conversion. Errors get the
    ''' same "GetEntityObject: " prefix as the Id overload.
    ''' </summary>
    Public Function GetEntityObject(ByVal EntityRow As System.Data.DataRow) As CLS_PrivemexDepositosInfo
        Try
            Return Me.m_PrivemexReportesDepositos_DAL.GetEntityObject(EntityRow)
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function

   
    ''' <summary>
    ''' The Id decides the operation: 0 calls Insert and any other value calls Update. The method
    ''' returns whatever Integer the DAL returns. For example, an entity with Id = 7 is sent to
    ''' Update.
    ''' </summary>
    Public Function Save(ByVal EntityObject As CLS_PrivemexDepositosInfo) As Integer
        Try
            If EntityObject IsNot Nothing Then
                With EntityObject
                    If .Id = 0 Then
                        Return Me.m_PrivemexReportesDepositos_DAL.Insert(EntityObject)
                    Else
                        Return Me.m_PrivemexReportesDepositos_DAL.Update(EntityObject)
                    End If
                End With
            Else
                ' This exception is caught by the method's own Catch. The caller therefore sees
                ' "Save: No recibí el parámetro correcto para guardar los datos."
                Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Save: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Passes the entity unchanged to the DAL's Exists check. This layer does no null check, and
    ''' errors come back with an "Exists: " prefix.
    ''' </summary>
    Public Function Exists(ByVal EntityObject As CLS_PrivemexDepositosInfo) As Boolean
        Try
            Return Me.m_PrivemexReportesDepositos_DAL.Exists(EntityObject)
        Catch ex As Exception
            Throw New Exception(String.Format("Exists: {0}", ex.Message))
        End Try
    End Function
#End Region

#Region "Details"

    ''' <summary>
    ''' Loads a record together with its details from the DAL. Unlike the CRUD region, the error
    ''' prefix includes the class name as well as the method name.
    ''' </summary>
    Public Function GetEntityObjectWithDetails(ByVal Id As Integer) As CLS_PrivemexDepositosInfo
        Try
            Return Me.m_PrivemexReportesDepositos_DAL.GetEntityObjectWithDetails(Id)
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_PrivemexDepositosBAL.GetEntityObjectWithDetails: {0}", ex.Message))
        End Try
    End Function
 
    ''' <summary>
    ''' Follows the same Id rule as Save: 0 inserts the header with its details, and any other Id
    ''' updates them. A Nothing argument fails with "CLS_PrivemexDepositosBAL.SaveWithDetails: "
    ''' prefixed to the message.
    ''' </summary>
    Public Function SaveWithDetails(ByVal PrivemexDepositosInfo As CLS_PrivemexDepositosInfo) As Integer
        Try
            If PrivemexDepositosInfo Is Nothing Then
                ' This throw is caught by the method's own Catch and prefixed with the class and
                ' method name.
                Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
            Else
                With PrivemexDepositosInfo
                    If .Id = 0 Then
                        Return CType(Me.m_PrivemexReportesDepositos_DAL, CLS_PrivemexDepositosDAL).InsertWithDetails(PrivemexDepositosInfo)
                    Else
                        Return CType(Me.m_PrivemexReportesDepositos_DAL, CLS_PrivemexDepositosDAL).UpdateWithDetails(PrivemexDepositosInfo)
                    End If
                End With
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_PrivemexDepositosBAL.SaveWithDetails: {0}", ex.Message))
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Both optional arguments are passed to the DAL exactly as given, defaults included (Nothing
    ''' and False). Any filtering or empty-table behaviour is left to the DAL.
    ''' </summary>
    Public Function GetDepositos(Optional CLABE As String = Nothing, Optional GetEmptyTable As Boolean = False) As Data.DataTable
        Try
            Return Me.m_PrivemexReportesDepositos_DAL.GetDepositos(CLABE, GetEmptyTable)
        Catch ex As Exception
            Throw New Exception(String.Format("GetDepositos: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Passes the same two arguments through to the DAL's RFC variant. Failures use the
    ''' "GetDepositos: " prefix, the same one as GetDepositos.
    ''' </summary>
    Public Function GetDepositosWithRFC(Optional CLABE As String = Nothing, Optional GetEmptyTable As Boolean = False) As Data.DataTable
        Try
            Return Me.m_PrivemexReportesDepositos_DAL.GetDepositosWithRFC(CLABE, GetEmptyTable)
        Catch ex As Exception
            Throw New Exception(String.Format("GetDepositos: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Takes no arguments and returns the DAL's detail table as-is. Errors get a
    ''' "GetDepositosDetail: " prefix.
    ''' </summary>
    Public Function GetDepositosDetail() As Data.DataTable
        Try
            Return Me.m_PrivemexReportesDepositos_DAL.GetDepositosDetail()
        Catch ex As Exception
            Throw New Exception(String.Format("GetDepositosDetail: {0}", ex.Message))
        End Try
    End Function

End Class
End Namespace
