' Supplies the ePrivemexDepositos book definition and passes deposit reads and saves through to
' CLS_PrivemexDepositosDAL. GetBookStructure combines the two constants with the field list from
' GetTemplateFields into a CLS_BookStructure. GetTemplateFields is Shared, so the layout can be
' built without an instance. Every data method forwards to the one DAL instance created in the
' constructor, and ConnectionString reads and writes that same instance's value. Save and
' SaveWithDetails choose between insert and update from the entity's Id.
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.SinfCore.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Namespace BusinessLayer
''' <summary>
''' Thin business layer over CLS_PrivemexDepositosDAL. It builds the ePrivemexDepositos book template and
''' forwards data calls, rewrapping any failure as a plain Exception whose message names the method.
''' </summary>
Public Class CLS_PrivemexDepositosBAL
    ''' <summary>
    ''' Copied into the template's Version by GetBookStructure; GetTemplateFields does not read it.
    ''' </summary>
    Public Const TemplateVersion As String = "1.0.0.4"
    ''' <summary>
    ''' GetBookStructure uses this three times: as the book Name, as the template Description and
    ''' inside the template name.
    ''' </summary>
    Public Const BookName As String = "ePrivemexDepositos"
#Region "Propiedades"
    ''' <summary>
    ''' Created once in New and never replaced, so every instance method and the ConnectionString
    ''' property work against the same DAL object.
    ''' </summary>
    Protected m_PrivemexReportesDepositos_DAL As CLS_PrivemexDepositosDAL
    ''' <summary>
    ''' Has no storage of its own; get and set go straight to the DAL's ConnectionString, so a value
    ''' set here is the one the DAL holds.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            Return Me.m_PrivemexReportesDepositos_DAL.ConnectionString
        End Get
        Set(value As String)
            Me.m_PrivemexReportesDepositos_DAL.ConnectionString = value
        End Set
    End Property
#End Region
#Region "Constructores"
    Public Sub New()
        ' Every instance member dereferences this field, and creating it here means none of them
        ' meet Nothing.
        Me.m_PrivemexReportesDepositos_DAL = New CLS_PrivemexDepositosDAL
    End Sub
#End Region
#Region "Métodos"
    ''' <summary>
    ''' AssemblyName reaches the CLS_BookStructure constructor unchanged; everything else is fixed
    ''' metadata plus the field list, with no database access.
    ''' </summary>
    Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
        Try

            ' With BookName as it stands this gives "Book ePrivemexDepositos".
            Dim m_TemplateName As String = String.Format("Book {0}", BookName)

            Dim m_BookInfo As New CLS_BookInfo
            m_BookInfo.Name = BookName
            m_BookInfo.Description = "Depósitos"
            ' Status is always Publicado and Description is the fixed text "Depósitos"; neither
            ' depends on the argument.
            m_BookInfo.Status = CLS_BookInfo.eStatus.Publicado

            'Cremos la plantilla a nivel BO
            Dim m_TemplateBO As New CLS_Template
            m_TemplateBO.Version = TemplateVersion
            m_TemplateBO.Description = BookName
            'Definimos todos los campos del template
            m_TemplateBO.Fields = GetTemplateFields()

            'Creamos la estructura del libro de negocios
            Return New CLS_BookStructure(AssemblyName, m_BookInfo, m_TemplateName, m_TemplateBO)

        Catch ex As Exception
            ' The new exception keeps only the message, prefixed "GetBookStructure: ", which is
            ' also written to the console; the original exception's type and stack trace are not
            ' carried on.
            Dim m_Message As String = String.Format("GetBookStructure: {0}", ex.Message)
            Console.WriteLine(m_Message)
            Throw New Exception(m_Message)
        End Try
    End Function
    ''' <summary>
    ''' Define la estructura del template para la empresa
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetTemplateFields() As CLS_Template_Field_Collection
        ' Fields are added in the order below, so the collection holds the header fields column by
        ' column, then the detail fields left to right.
        Dim m_TemplateFields As New CLS_Template_Field_Collection

        ' Reused for every field after the first; each block starts with New so the objects
        ' already added are not overwritten by later assignments.
        Dim m_TemplateBO As CLS_Template_Fields

        'NOTA: El tamaño de (cada) Fila es de 112 px y el de (cada) Renglón es de 21 px


        Dim m_ClaveLiquidacion As New CLS_Template_Fields
        ' Header fields (SectionType "E") sit in columns 112 wide, stacked in 21-px rows from Y 5.
        ' For example, the fourth field of a column (n = 3) sits at 5 + 21·3 = 68. Unlike every
        ' other field, this one is given no TabIndex.
        m_ClaveLiquidacion.Description = "Clave liquidación"
        m_ClaveLiquidacion.SectionType = "E"c
        m_ClaveLiquidacion.FieldType = "CLAVE"
        m_ClaveLiquidacion.FieldName = "ClaveLiquidacion"
        m_ClaveLiquidacion.Coord_X = 5
        m_ClaveLiquidacion.Coord_Y = 5
        m_ClaveLiquidacion.Width = 112
        m_TemplateFields.Add(m_ClaveLiquidacion)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Clave moneda"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "CLAVE"
        ' TabIndex values rise in the order fields are added, from 4 here to 112 on the last
        ' detail field, mostly in steps of 4.
        m_TemplateBO.TabIndex = 4
        m_TemplateBO.FieldName = "ClaveMoneda"
        m_TemplateBO.Coord_X = 5
        m_TemplateBO.Coord_Y = 26
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Moneda (Descr.)"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "TEXTO"
        ' In the header, only TEXTO fields set Length (20 or 255); the CLAVE, FECHA, SINO and
        ' NUMERO header fields leave it unset, while every detail field sets 255.
        m_TemplateBO.Length = 20
        m_TemplateBO.TabIndex = 8
        m_TemplateBO.FieldName = "MonedaDescripcion"
        m_TemplateBO.Coord_X = 5
        m_TemplateBO.Coord_Y = 47
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Nombre del cliente"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "TEXTO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 12
        m_TemplateBO.FieldName = "NombreCliente"
        m_TemplateBO.Coord_X = 5
        m_TemplateBO.Coord_Y = 68
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Número de contrato"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "TEXTO"
        m_TemplateBO.Length = 20
        m_TemplateBO.TabIndex = 16
        m_TemplateBO.FieldName = "NumeroContrato"
        m_TemplateBO.Coord_X = 5
        m_TemplateBO.Coord_Y = 89
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Sucursal"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "TEXTO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 20
        m_TemplateBO.FieldName = "SucursalContrato"
        m_TemplateBO.Coord_X = 5
        m_TemplateBO.Coord_Y = 110
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Fecha"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "FECHA"
        m_TemplateBO.TabIndex = 24
        m_TemplateBO.FieldName = "Fecha"
        m_TemplateBO.Coord_X = 5
        m_TemplateBO.Coord_Y = 131
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Hora"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "FECHA"
        m_TemplateBO.TabIndex = 28
        m_TemplateBO.FieldName = "Hora"
        ' Fecha and Hora are both FECHA fields; only this one sets HourType to True.
        m_TemplateBO.HourType = True
        m_TemplateBO.Coord_X = 5
        m_TemplateBO.Coord_Y = 153
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Saldado"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "SINO"
        m_TemplateBO.TabIndex = 30
        ' Five header fields get a Letter: this SINO field gets "E", and the NUMERO fields
        ' AliasDepositante, EmpleadoId, MontoDepositado and MontoRecibido get "A" to "D" in that
        ' order. No detail field sets one.
        m_TemplateBO.Letter = "E"
        m_TemplateBO.FieldName = "Saldado"
        m_TemplateBO.Coord_X = 5
        m_TemplateBO.Coord_Y = 174
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)


        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Depositante"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "TEXTO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 32
        m_TemplateBO.FieldName = "NombreDepositante"
        ' The second header column starts here: X moves from 5 to 305 and Y restarts at 5.
        m_TemplateBO.Coord_X = 305
        m_TemplateBO.Coord_Y = 5
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Alias"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "NUMERO"
        m_TemplateBO.TabIndex = 36
        m_TemplateBO.Letter = "A"
        m_TemplateBO.FieldName = "AliasDepositante"
        m_TemplateBO.Coord_X = 305
        m_TemplateBO.Coord_Y = 26
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Id del empleado"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "NUMERO"
        m_TemplateBO.TabIndex = 40
        m_TemplateBO.Letter = "B"
        m_TemplateBO.FieldName = "EmpleadoId"
        m_TemplateBO.Coord_X = 305
        m_TemplateBO.Coord_Y = 47
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "CLABE (Depositante)"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "CLAVE"
        m_TemplateBO.TabIndex = 44
        m_TemplateBO.FieldName = "CLABEDepositante"
        m_TemplateBO.Coord_X = 305
        m_TemplateBO.Coord_Y = 68
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Correo"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "TEXTO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 48
        m_TemplateBO.FieldName = "CorreoDepositante"
        m_TemplateBO.Coord_X = 305
        m_TemplateBO.Coord_Y = 89
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Monto depositado"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "NUMERO"
        m_TemplateBO.TabIndex = 52
        m_TemplateBO.Letter = "C"
        m_TemplateBO.FieldName = "MontoDepositado"
        m_TemplateBO.Coord_X = 305
        m_TemplateBO.Coord_Y = 110
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "CLABE (Contrato)"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "CLAVE"
        m_TemplateBO.TabIndex = 56
        m_TemplateBO.FieldName = "CLABEContrato"
        ' The third header column sits at X 605, again restarting at Y 5; it holds four fields.
        m_TemplateBO.Coord_X = 605
        m_TemplateBO.Coord_Y = 5
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)


        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Empresa"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "TEXTO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 60
        m_TemplateBO.FieldName = "Empresa"
        m_TemplateBO.Coord_X = 605
        m_TemplateBO.Coord_Y = 26
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Monto recibido"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "NUMERO"
        m_TemplateBO.TabIndex = 64
        m_TemplateBO.Letter = "D"
        m_TemplateBO.FieldName = "MontoRecibido"
        m_TemplateBO.Coord_X = 605
        m_TemplateBO.Coord_Y = 47
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Banco receptor"
        m_TemplateBO.SectionType = "E"c
        m_TemplateBO.FieldType = "TEXTO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 68
        m_TemplateBO.FieldName = "BancoReceptor"
        m_TemplateBO.Coord_X = 605
        m_TemplateBO.Coord_Y = 68
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        ' ...........................'
        ' Detail '
        ' ...........................'
        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "UUID"
        ' Detail fields (SectionType "D") all share Y 0 and sit side by side at X = 112 ×
        ' position, matching Width 112. The eleventh and last field therefore lands at 112 × 10 =
        ' 1120.
        m_TemplateBO.SectionType = "D"c
        m_TemplateBO.FieldType = "TEXTO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 72
        m_TemplateBO.FieldName = "UUID"
        m_TemplateBO.Coord_X = 0
        m_TemplateBO.Coord_Y = 0
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "FolioSeries"
        m_TemplateBO.SectionType = "D"c
        m_TemplateBO.FieldType = "TEXTO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 76
        m_TemplateBO.FieldName = "FolioSeries"
        m_TemplateBO.Coord_X = 112
        m_TemplateBO.Coord_Y = 0
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "FolioNumber"
        m_TemplateBO.SectionType = "D"c
        m_TemplateBO.FieldType = "NUMERO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 80
        m_TemplateBO.FieldName = "FolioNumber"
        m_TemplateBO.Coord_X = 224
        m_TemplateBO.Coord_Y = 0
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Fecha"
        m_TemplateBO.SectionType = "D"c
        m_TemplateBO.FieldType = "FECHA"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 84
        ' Description repeats the header's "Fecha", but FieldName is InvoiceDate, so the two
        ' fields differ by name.
        m_TemplateBO.FieldName = "InvoiceDate"
        m_TemplateBO.Coord_X = 336
        m_TemplateBO.Coord_Y = 0
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Moneda"
        m_TemplateBO.SectionType = "D"c
        m_TemplateBO.FieldType = "TEXTO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 88
        m_TemplateBO.FieldName = "Moneda"
        m_TemplateBO.Coord_X = 448
        m_TemplateBO.Coord_Y = 0
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)


        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Paridad"
        m_TemplateBO.SectionType = "D"c
        m_TemplateBO.FieldType = "NUMERO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 92
        m_TemplateBO.FieldName = "Paridad"
        m_TemplateBO.Coord_X = 560
        m_TemplateBO.Coord_Y = 0
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "ImpSaldoAnt"
        m_TemplateBO.SectionType = "D"c
        m_TemplateBO.FieldType = "NUMERO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 96
        m_TemplateBO.FieldName = "ImpSaldoAnt"
        m_TemplateBO.Coord_X = 672
        m_TemplateBO.Coord_Y = 0
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Subtotal"
        m_TemplateBO.SectionType = "D"c
        m_TemplateBO.FieldType = "NUMERO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 100
        m_TemplateBO.FieldName = "Subtotal"
        m_TemplateBO.Coord_X = 784
        m_TemplateBO.Coord_Y = 0
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "Total"
        m_TemplateBO.SectionType = "D"c
        m_TemplateBO.FieldType = "NUMERO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 104
        m_TemplateBO.FieldName = "Total"
        m_TemplateBO.Coord_X = 896
        m_TemplateBO.Coord_Y = 0
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "ImpPagado"
        m_TemplateBO.SectionType = "D"c
        m_TemplateBO.FieldType = "NUMERO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 108
        m_TemplateBO.FieldName = "ImpPagado"
        m_TemplateBO.Coord_X = 1008
        m_TemplateBO.Coord_Y = 0
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        m_TemplateBO = New CLS_Template_Fields
        m_TemplateBO.Description = "SaldoActual"
        m_TemplateBO.SectionType = "D"c
        m_TemplateBO.FieldType = "NUMERO"
        m_TemplateBO.Length = 255
        m_TemplateBO.TabIndex = 112
        m_TemplateBO.FieldName = "SaldoActual"
        m_TemplateBO.Coord_X = 1120
        m_TemplateBO.Coord_Y = 0
        m_TemplateBO.Width = 112
        m_TemplateFields.Add(m_TemplateBO)

        ' A new collection is built on every call, so changes a caller makes to it do not affect
        ' later calls.
        Return m_TemplateFields

    End Function
    ''' <summary>
    ''' Looks up one record by Id. Any DAL failure comes back as a plain Exception whose message is
    ''' "GetEntityObject: " followed by the original text.
    ''' </summary>
    Public Function GetEntityObject(Id As Integer) As CLS_PrivemexDepositosInfo
        Try
            Return m_PrivemexReportesDepositos_DAL.GetEntityObject(Id)
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Unlike its overloads, this one rethrows with the DAL message alone, with no method-name
    ''' prefix.
    ''' </summary>
    Public Function GetEntityObject() As List(Of CLS_PrivemexDepositosInfo)
        Try
            Return m_PrivemexReportesDepositos_DAL.GetEntityObject()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The DAL maps the DataRow; failures use the same "GetEntityObject: " prefix as the Id
    ''' overload.
    ''' </summary>
    Public Function GetEntityObject(EntityRow As DataRow) As CLS_PrivemexDepositosInfo
        Try
            Return m_PrivemexReportesDepositos_DAL.GetEntityObject(EntityRow)
        Catch ex As Exception
            Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Id 0 marks a new record and goes to Insert; any other Id, negatives included, goes to
    ''' Update. The Integer returned is whatever that DAL call returns.
    ''' </summary>
    Public Function Save(EntityObject As CLS_PrivemexDepositosInfo) As Integer
        Try
            If Not EntityObject Is Nothing Then
                If EntityObject.Id = 0 Then
                    'INGRESANDO  
                    Return m_PrivemexReportesDepositos_DAL.Insert(EntityObject)
                Else
                    'ACTUALIZANDO  
                    Return m_PrivemexReportesDepositos_DAL.Update(EntityObject)
                End If
            Else
                ' Thrown inside the Try, so the caller receives it rewrapped as "Save: No recibí
                ' el parámetro correcto para guardar los datos."
                Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Save: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Unlike Save, this method makes no Nothing check; the DAL receives the argument as given.
    ''' </summary>
    Public Function Exists(EntityObject As CLS_PrivemexDepositosInfo) As Boolean
        Try
            Return m_PrivemexReportesDepositos_DAL.Exists(EntityObject)
        Catch ex As Exception
            Throw New Exception(String.Format("Exists: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' The error prefix includes the class name, unlike the shorter prefixes used by
    ''' GetEntityObject.
    ''' </summary>
    Public Function GetEntityObjectWithDetails(Id As Integer) As CLS_PrivemexDepositosInfo
        Try
            Return m_PrivemexReportesDepositos_DAL.GetEntityObjectWithDetails(Id)
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_PrivemexDepositosBAL.GetEntityObjectWithDetails: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Same insert-or-update rule on Id as Save, but through the WithDetails DAL methods. A Nothing
    ''' argument fails with its message prefixed "CLS_PrivemexDepositosBAL.SaveWithDetails: ".
    ''' </summary>
    Public Function SaveWithDetails(PrivemexDepositosInfo As CLS_PrivemexDepositosInfo) As Integer
        Try
            If PrivemexDepositosInfo Is Nothing Then
                Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
            Else
                If PrivemexDepositosInfo.Id = 0 Then
                    'INGRESANDO  
                    Return m_PrivemexReportesDepositos_DAL.InsertWithDetails(PrivemexDepositosInfo)
                Else
                    'ACTUALIZANDO  
                    Return m_PrivemexReportesDepositos_DAL.UpdateWithDetails(PrivemexDepositosInfo)
                End If
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_PrivemexDepositosBAL.SaveWithDetails: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Both arguments go to the DAL unchanged; with no arguments, CLABE is Nothing and
    ''' GetEmptyTable is False. The DAL decides what those values filter or return.
    ''' </summary>
    Public Function GetDepositos(Optional CLABE As String = Nothing, Optional GetEmptyTable As Boolean = False) As DataTable
        Try
            Return Me.m_PrivemexReportesDepositos_DAL.GetDepositos(CLABE, GetEmptyTable)
        Catch ex As Exception
            Throw New Exception(String.Format("GetDepositos: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Takes the same arguments and defaults as GetDepositos and sends them to the DAL's WithRFC
    ''' query; its error prefix is "GetDepositos: ", the same text GetDepositos uses.
    ''' </summary>
    Public Function GetDepositosWithRFC(Optional CLABE As String = Nothing, Optional GetEmptyTable As Boolean = False) As DataTable
        Try
            Return Me.m_PrivemexReportesDepositos_DAL.GetDepositosWithRFC(CLABE, GetEmptyTable)
        Catch ex As Exception
            Throw New Exception(String.Format("GetDepositos: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Takes no filter; the table comes straight from the DAL, and failures are prefixed
    ''' "GetDepositosDetail: ".
    ''' </summary>
    Public Function GetDepositosDetail() As DataTable
        Try
            Return Me.m_PrivemexReportesDepositos_DAL.GetDepositosDetail()
        Catch ex As Exception
            Throw New Exception(String.Format("GetDepositosDetail: {0}", ex.Message))
        End Try
    End Function
#End Region

End Class
End Namespace
