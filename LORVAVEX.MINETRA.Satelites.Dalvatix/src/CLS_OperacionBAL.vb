' Business layer for operations (pre-invoices). It chooses between insert, update or skip before
' handing work to CLS_OperacionDAO, and it fetches single operations and pending-operation tables.
' It also maintains the books and table fields that store operations, and it validates a
' pre-invoice's totals before use. All persistence goes through m_OperacionDAO, and the
' ConnectionString property reads and writes that DAO's connection string. Retrieval methods
' replace the DAO with a fresh instance that carries the same connection string. Save first calls
' ExisteOperacion, which copies Id, BookId and status flags from the stored record onto the
' caller's object, so the insert/update choice and the returned Id rest on that lookup.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.Data
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.BusinessLayer.Complementos
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.DataAccessObjects
Imports LORVAVEX.EVRERA.BusinessLayer
Imports LORVAVEX.EVRERA.[GLOBAL]

Imports System.Math
Partial Public Class CLS_OperacionBAL

  ''' <summary>
  ''' DAO behind every persistence call and behind the ConnectionString property; retrieval methods
  ''' swap in a new instance, so callers holding a reference to the old one will not see later
  ''' changes.
  ''' </summary>
  Protected m_OperacionDAO As CLS_OperacionDAO
  ''' <summary>
  ''' Defaults to the Windows Forms application startup folder until TempPath is set.
  ''' </summary>
  Private m_TempPath As String = Global.System.Windows.Forms.Application.StartupPath
  Public m_ErrorLimites As Boolean = False

#Region "Propiedades de acceso a a base de datos"
  Private OperacionDAO As CLS_OperacionDAO
  Private BookSeries As List(Of Integer)
  ''' <summary>
  ''' Pass-through to m_OperacionDAO, so it only works once the constructor has created that DAO,
  ''' and it always reflects whichever DAO instance is current.
  ''' </summary>
  Public Property ConnectionString() As String
    Get
      Return m_OperacionDAO.ConnectionString
    End Get
    Set(ByVal value As String)
      m_OperacionDAO.ConnectionString = value
    End Set
  End Property
  Public Property TempPath() As String
    Get
      Return m_TempPath
    End Get
    Set(ByVal value As String)
      m_TempPath = value
    End Set
  End Property

#End Region
  ''' <summary>
  ''' Constructor básico de la clase de negocios
  ''' </summary>
  Public Sub New()
    ' m_OperacionDAO must exist here because ConnectionString reads and writes through it.
    OperacionDAO = New CLS_OperacionDAO
    BookSeries = New List(Of Integer)
    m_OperacionDAO = New CLS_OperacionDAO
  End Sub
#Region "Operaciones CRUD"

#Region "Create"

  ''' <summary>
  ''' Guarda la información de la Operacion en la tabla de Operacion
  ''' </summary>
  ''' <param name="OperacionInfo">La información de la Operacion</param>
  ''' <returns>Id del registro que se agregó o se modificó en la base de datos</returns>
  Public Overridable Function Save(ByVal SerieInfo As CLS_SerieInfo, ByVal OperacionInfo As CLS_OperacionInfo) As Integer
    Try
      Dim _Id As Integer
      ' ExisteOperacion overwrites OperacionInfo.Id, BookId, IsGenerated and IsCancelled from the
      ' stored record, so the IsGenerated test below reads the database value, not what the caller
      ' passed in.
      If Not ExisteOperacion(SerieInfo, OperacionInfo) Then
        _Id = m_OperacionDAO.Insert(SerieInfo, OperacionInfo)
      Else
        ' A generated operation is left as stored; the caller still gets its Id, so a save of an
        ' already generated record has no effect on the database.
        If OperacionInfo.IsGenerated Then
          _Id = OperacionInfo.Id
        Else
          _Id = m_OperacionDAO.Update(OperacionInfo)
        End If
      End If
      Return _Id
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  Public Overridable Function ActualizarUUID(ByVal SerieInfo As CLS_SerieInfo, ByVal OperacionInfo As CLS_OperacionInfo) As Integer
    Try
      ' Mutates the caller's object: the book of the series replaces whatever BookId the operation
      ' carried before the UUID update is written.
      OperacionInfo.BookId = SerieInfo.BookId
      Dim _Id As Integer = m_OperacionDAO.UpdateUUID(OperacionInfo)
      Return _Id
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  ''' <summary>
  ''' Overload without a series: the existence check looks the operation up by its voucher type and
  ''' does not look at the cancelled flag, so any match, cancelled or not, is updated rather than
  ''' re-inserted.
  ''' </summary>
  Public Overridable Function Save(ByVal OperacionInfo As CLS_OperacionInfo) As Integer
    Try
      Dim _Id As Integer
      If Not ExisteOperacion(OperacionInfo) Then
        _Id = m_OperacionDAO.Insert(OperacionInfo)
      Else
        _Id = m_OperacionDAO.Update(OperacionInfo)
      End If
      Return _Id
    Catch ex As Exception
      Throw ex
    End Try
  End Function
  Public Overridable Function UpdateOperacionComprobante(ByVal OperacionInfo As CLS_OperacionInfo) As Integer
    Try

      Dim _Id As Integer = m_OperacionDAO.UpdateOperacionComprobante(OperacionInfo)
      Return _Id
    Catch ex As Exception
      Throw ex
    End Try
  End Function
  ''' <summary>
  ''' Only the foreign-trade book name is handled; any other name returns False without touching the
  ''' database.
  ''' </summary>
  Public Overridable Function SaveTo(ByVal BookName As String, ByVal OperacionInfo As CLS_OperacionInfo) As Boolean
    Dim _Result As Boolean = False
    Try
      If BookName = CLS_ComercioExteriorBAL.BookName Then
        _Result = m_OperacionDAO.InsertCCE2(OperacionInfo)
      End If
      Return _Result
    Catch ex As Exception
      Throw ex
    End Try
  End Function

#End Region

#Region "PDFFile"
  ''' <summary>
  ''' Guarda el archivo pdf de la Operacion
  ''' </summary>
  Public Function SavePDFFile(ByVal OperacionInfo As CLS_OperacionInfo) As Integer
    Try
      Dim _Id As Integer
      _Id = m_OperacionDAO.UpdatePDFFile(OperacionInfo)
      Return _Id
    Catch ex As Exception
      Throw ex
    End Try
  End Function
#End Region

#Region "Retrieve"

  ''' <summary>
  ''' Obtiene una Operacion y sus movimientos
  ''' </summary>
  ''' <param name="SerieInfo">Serie sobre la cual se obtienen los folios</param>
  ''' <returns>Objeto Operacion</returns>
  Public Function GetOperacion(ByVal SerieInfo As CLS_SerieInfo, ByVal OperacionId As Integer) As CLS_OperacionInfo
    Try
      ' The connection string is read through the current DAO before it is replaced; reversing
      ' these steps would leave the new DAO without a connection string.
      Dim _ConnString As String = ConnectionString
      m_OperacionDAO = New CLS_OperacionDAO
      m_OperacionDAO.ConnectionString = _ConnString
      Dim _OperacionInfo As New CLS_OperacionInfo
      _OperacionInfo.Id = OperacionId
      _OperacionInfo = m_OperacionDAO.GetOperacion(SerieInfo, _OperacionInfo)
      Return _OperacionInfo
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  Public Function GetOperacionByComprobante(ByVal SerieInfo As CLS_SerieInfo, ByVal OperationBookId As Integer, ByVal OperationId As Integer) As CLS_OperacionInfo
    Try
      Dim _ConnString As String = ConnectionString
      m_OperacionDAO = New CLS_OperacionDAO
      m_OperacionDAO.ConnectionString = _ConnString
      Dim _OperacionInfo As New CLS_OperacionInfo
      _OperacionInfo.Id = OperationId
      _OperacionInfo = m_OperacionDAO.GetOperacionByComprobante(SerieInfo, OperationBookId, _OperacionInfo.Id)
      Return _OperacionInfo
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  ''' <summary>
  ''' ConnString is forwarded to the DAO as given; the empty default is passed along unchanged.
  ''' </summary>
  Public Function GetOperacionByComprobantePago(ByVal Num_Doc As String, Optional ByVal ConnString As String = "") As CLS_OperacionInfo
    Try
      Dim _ConnString As String = ConnectionString
      m_OperacionDAO = New CLS_OperacionDAO
      m_OperacionDAO.ConnectionString = _ConnString
      Dim _OperacionInfo As New CLS_OperacionInfo
      ' CInt throws for non-numeric text, so Num_Doc must hold digits even though the DAO receives
      ' the original string; the Id set here is discarded when the DAO result replaces the object.
      _OperacionInfo.Id = CInt(Num_Doc)
      _OperacionInfo = m_OperacionDAO.GetOperacionByComprobantePago(Num_Doc, ConnString)
      Return _OperacionInfo
    Catch ex As Exception
      Throw ex
    End Try
  End Function


    ''' <summary>
    ''' Obtiene la informacion de las operaciones pendientes
    ''' </summary>
    Public Function GetOperacionesPendientesTable(Optional CamposExtra As String = "", Optional SkipSeriesId As List(Of Integer) = Nothing) As DataTable
    Try
      Dim _ConnString As String = ConnectionString
      m_OperacionDAO = New CLS_OperacionDAO
      m_OperacionDAO.ConnectionString = _ConnString
      Return m_OperacionDAO.GetOperacionesTable(False, CamposExtra, SkipSeriesId)
    Catch ex As Exception
      Throw ex
    End Try
  End Function

    ''' <summary>
    ''' Obtiene la informacion de las operaciones pendientes
    ''' </summary>
    Public Function GetOperacionesPendientesTableAll(Optional CamposExtra As String = "", Optional SkipSeriesId As List(Of Integer) = Nothing) As DataTable
        Try
            Dim _ConnString As String = ConnectionString
            m_OperacionDAO = New CLS_OperacionDAO
            m_OperacionDAO.ConnectionString = _ConnString
            Return m_OperacionDAO.GetOperacionesTableALDEVIA(True, CamposExtra, SkipSeriesId)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

  Public Function GetOperacionesPendientesTablePorUsuario() As DataTable
    Try
      Dim _ConnString As String = ConnectionString
      m_OperacionDAO = New CLS_OperacionDAO
      m_OperacionDAO.ConnectionString = _ConnString
      ' Loads every pending operation and then filters in memory rather than in the query.
      Dim _Table As DataTable = m_OperacionDAO.GetOperacionesTable(False, "", Nothing)
      ' Keeps only rows whose USUARIO column equals the trimmed initials of the global user; the
      ' initials are placed as a quoted literal inside the DataTable filter expression.
      Dim _Rows As DataRow() = _Table.Select("USUARIO = '" & gUsuario.Iniciales.Trim & "'")

      Dim _TableToShow As DataTable = Nothing
      ' Clone copies the schema only, so the result starts empty and ImportRow adds just the
      ' matching rows; with no matches an empty table with the full column set is returned.
      _TableToShow = _Table.Clone
      For Each _ReportRow As DataRow In _Rows
        _TableToShow.ImportRow(_ReportRow)
      Next
      Return _TableToShow
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  Public Function GetLastOperacion(ByVal serie As String) As Integer
    Try
      Dim _ConnString As String = ConnectionString
      m_OperacionDAO = New CLS_OperacionDAO
      m_OperacionDAO.ConnectionString = _ConnString
      Return m_OperacionDAO.GetLastOperacion(serie)
    Catch ex As Exception
      Throw ex
    End Try
  End Function
#End Region
#End Region
    ''' <summary>
    ''' Verifica si existe la Operacion en la base de datos
    ''' </summary>
    Private Function ExisteOperacion(ByVal SerieInfo As CLS_SerieInfo, ByVal OperacionInfo As CLS_OperacionInfo) As Boolean
    Try
      Dim _InfoExisting As CLS_OperacionInfo = m_OperacionDAO.GetOperacionByNumeroControl(SerieInfo, OperacionInfo)
      If _InfoExisting IsNot Nothing AndAlso Not _InfoExisting.IsCancelled Then
        OperacionInfo.Id = _InfoExisting.Id
        OperacionInfo.BookId = _InfoExisting.BookId
        OperacionInfo.IsGenerated = _InfoExisting.IsGenerated
        OperacionInfo.IsCancelled = _InfoExisting.IsCancelled
        Return True
      Else
        ' Id is reset to 0 so a later insert cannot reuse an Id the caller passed in.
        OperacionInfo.Id = 0
        ' When the stored record exists but is cancelled, IsCancelled True is carried to the
        ' caller while the method still reports that no record exists.
        If _InfoExisting IsNot Nothing Then OperacionInfo.IsCancelled = _InfoExisting.IsCancelled
        Return False
      End If
    Catch ex As Exception
      Throw ex
    End Try
  End Function

    ''' <summary>
    ''' Verifica si existe la Operacion en la base de datos
    ''' </summary>
    Private Function ExisteOperacion(ByVal OperacionInfo As CLS_OperacionInfo) As Boolean
    Try
      ' Lookup by voucher type and operation; unlike the series overload, a cancelled record still
      ' counts as existing.
      Dim _InfoExisting As CLS_OperacionInfo = m_OperacionDAO.GetOperacion(OperacionInfo.TipoComprobante, OperacionInfo)
      If _InfoExisting IsNot Nothing Then
        OperacionInfo.Id = _InfoExisting.Id
        OperacionInfo.BookId = _InfoExisting.BookId
        OperacionInfo.IsGenerated = _InfoExisting.IsGenerated
        OperacionInfo.IsCancelled = _InfoExisting.IsCancelled
        Return True
      Else
        OperacionInfo.Id = 0
        If _InfoExisting IsNot Nothing Then OperacionInfo.IsCancelled = _InfoExisting.IsCancelled
        Return False
      End If
    Catch ex As Exception
      Throw ex
    End Try
  End Function
  ''' <summary>
  ''' True when the DAO reports a nonzero row count; 0 rows gives False. Errors from the DAO
  ''' propagate directly.
  ''' </summary>
  Public Function UpdateStatusGenerado(ByVal OperacionInfo As CLS_OperacionInfo) As Boolean
        Dim _NumRows As Integer = m_OperacionDAO.UpdateStatusGenerado(OperacionInfo, "")
        Return (_NumRows <> 0)
  End Function
  ''' <summary>
  ''' EsCancelacion is passed to the DAO unchanged; the result is True when any row was affected.
  ''' </summary>
  Public Function UpdateFolioPolizaCXC(ByVal OperacionInfo As CLS_OperacionInfo, ByVal EsCancelacion As Boolean) As Boolean
    Dim _NumRows As Integer = m_OperacionDAO.UpdateFolioPolizaCXC(OperacionInfo, EsCancelacion)
    Return (_NumRows <> 0)
  End Function
  ''' <summary>
  ''' Checks every series returned by GetSeriesComprobantes and returns True only when each series'
  ''' book exists.
  ''' </summary>
  Public Function CheckIfBookExists() As Boolean

    Dim _Result As Boolean = True
    Dim _Exist As Boolean = False
    Dim _BookName As String
    Dim _XXYY As String
        Dim _Book As CLS_Book
        Dim _SerieBal As CLS_SerieBAL
    Dim _ListSeries As List(Of CLS_SerieInfo)
    Try
      _Result = True
      _SerieBal = New CLS_SerieBAL
      _ListSeries = _SerieBal.GetSeriesComprobantes()
      _XXYY = Mid(Format(Now.Year, "0#"), 3, 2)
      For Each _Serie As CLS_SerieInfo In _ListSeries
        _Book = New CLS_Book
        _BookName = _Book.GetBookName(_Serie.BookId)
        If _Book.ChkifBookExists(_BookName) Then
          ' _Exist is False, so an existing book leaves _Result unchanged and a missing book
          ' forces it to False for the rest of the loop; with no series the result stays True.
          _Result = _Result And (Not _Exist)
        Else
          _Result = _Result And _Exist
        End If
      Next

      Return _Result
    Catch ex As Exception
      Throw ex
    End Try
  End Function


    ''' <summary>
    ''' Makes sure a book exists for every voucher type and every month of the current year, then
    ''' lets the DAO check the fields of each book.
    ''' </summary>
    Public Function CreateOperacionBook() As Integer

        Dim _BookId As Integer
        Dim _BookName As String
        Dim _OperacionDAO As CLS_OperacionDAO
        Dim _TipoComprobanteBAL As CLS_TipoComprobanteBAL
        Dim _ListTipoComprobante As List(Of CLS_TipoComprobanteInfo)
        Dim _XXYY As String
        Dim _MM As String

        Try
            _OperacionDAO = New CLS_OperacionDAO
            _TipoComprobanteBAL = New CLS_TipoComprobanteBAL
            _ListTipoComprobante = _TipoComprobanteBAL.GetTiposComprobante
            ' Format(2024, "0#") gives "2024"; with month 3 giving "03", a voucher type 1 book is
            ' named BookName & "1" & "2024" & "03".
            _XXYY = Format(Now.Year, "0#")
            For Each _TipoComprobante As CLS_TipoComprobanteInfo In _ListTipoComprobante

                For _Mes As Integer = 1 To 12
                    _MM = Format(_Mes, "0#")

                    _BookName = String.Format("{0}{1}{2}{3}", CLS_OperacionDAO.BookName, CStr(_TipoComprobante.TipoCfd), _XXYY, _MM)

                    Dim _Book As New CLS_Book
                    If Not _Book.ChkifBookExists(_BookName) Then
                        ' New books get a Spanish description built from the month name and year,
                        ' such as "Prefacturas de marzo de 2024", and use the current
                        ' ConnectionString.
                        _BookId = MOD_Funciones.CreateBook(_BookName, String.Format("Prefacturas de {0} de {1}", CLS_DateTime.GetMonthName_ESMX(_Mes), Now.Year), True, False, 370, ConnectionString)
                    End If

                    ' _BookId is only assigned when a book is created and keeps that value through
                    ' later iterations, so a book that already exists has its fields checked only
                    ' if some earlier book in this run was created.
                    If _BookId > 0 Then
                        _OperacionDAO.CheckFields(_BookName)
                    End If
                Next
            Next


            ' Returns the Id of the last book created in this run, or 0 when every book already
            ' existed.
            Return _BookId
        Catch ex As Exception
            Throw ex
        End Try
    End Function

  ''' <summary>
  ''' Runs the DAO field check on the book of each series except retention series; the value
  ''' returned is the result from the last checked book, or 0 when none was checked.
  ''' </summary>
  Public Function CheckFields() As Integer

    Dim _Result As Integer
    Dim _SerieBAL As CLS_SerieBAL
    Dim _ListSeries As List(Of CLS_SerieInfo)
    Dim _CFDIDAO As CLS_OperacionDAO
    Dim _XXYY As String
    Try
      _SerieBAL = New CLS_SerieBAL
      _ListSeries = _SerieBAL.GetSeriesComprobantes()
      _CFDIDAO = New CLS_OperacionDAO
      _XXYY = Mid(Format(Now.Year, "0#"), 3, 2)
      For Each _Serie As CLS_SerieInfo In _ListSeries
        Dim _Book As New CLS_Book
        Dim _BookName As String = _Book.GetBookName(_Serie.BookId)
        If Not (_Serie.IsRetencion) Then
          _Result = _CFDIDAO.CheckFields(_BookName)
        End If
      Next
      Return _Result
    Catch ex As Exception
      Throw ex
    End Try
  End Function


  ''' <summary>
  ''' Alters the discount-percentage and IVA-percentage fields on each series' book, in that order;
  ''' the return value comes from the last IVA alteration, or 0 when there are no series.
  ''' </summary>
  Public Function AlterTableFieldsOperacion() As Integer
    Dim _Result As Integer
    Dim _SerieBAL As CLS_SerieBAL
    Dim _ListSeries As List(Of CLS_SerieInfo)
    Dim _CFDIDAO As CLS_OperacionDAO
    Dim _XXYY As String
    Try
      _SerieBAL = New CLS_SerieBAL()
      _ListSeries = _SerieBAL.GetSeriesComprobantes()
      _CFDIDAO = New CLS_OperacionDAO
      _XXYY = Mid(Format(Now.Year, "0#"), 3, 2)
      For Each _Serie As CLS_SerieInfo In _ListSeries
        Dim _Book As New CLS_Book
        Dim _BookName As String = _Book.GetBookName(_Serie.BookId)
        _Result = _CFDIDAO.AlterTableFieldDescuentoPct(_BookName)

        _Result = _CFDIDAO.AlterTableFieldIvaPct(_BookName)
      Next
      Return _Result
    Catch ex As Exception
      Throw ex
    End Try
  End Function

    ''' <summary>
    ''' regresa el schema para la tabla de Facturaspreliminares
    ''' </summary>
    Public Function GetOperacionTableSchema() As DataTable
        Try
            Dim _ConnString As String = ConnectionString
            m_OperacionDAO = New CLS_OperacionDAO()
            m_OperacionDAO.ConnectionString = _ConnString

            Return m_OperacionDAO.GetOperacionTableSchema()
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' regresa el schema para la tabla de Facturaspreliminares
    ''' </summary>
    Public Function GetOperacionDetailTableSchema() As DataTable
        Try
            Dim _ConnString As String = ConnectionString
            m_OperacionDAO = New CLS_OperacionDAO
            m_OperacionDAO.ConnectionString = _ConnString

            Return m_OperacionDAO.GetOperacionDetailTableSchema()
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Este metodo crea las columnas que debe llevar las vistas de las prefacturas para las configuraciones que tienen IVA en detalle
    ''' </summary>
    Public Function GetConfigurationIvaEnDetalle(ByVal BookId As Integer) As CLS_BookStructure
        Dim _Book As CLS_Book
        Dim _Template As CLS_Template
        Dim _RetVal As CLS_BookStructure = Nothing
        Try
            If BookId > 0 Then
                _Book = New CLS_Book
                Dim _BookInfo As CLS_BookInfo = _Book.GetBook(BookId)
                _Template = New CLS_Template(_BookInfo.TemplateId)

                If _Template.Id > 0 Then

                    With _Template.Fields
                        ' Per-line discount percentage becomes visible, optional and editable,
                        ' defaulting to 0.
                        With .GetField("PorcDstoDet", "D"c)
                            .DefaultValue = 0
                            .Hide = False
                            .isMandatory = False
                            .Read_Only = False
                            .TabIndex = 56
                        End With


                        ' Per-line IVA amount is shown and required but read-only, so users see it
                        ' without typing it; tab index 64 places it after the discount field at
                        ' 56.
                        With .GetField("CantIVADet", "D"c)
                            .DefaultValue = 0
                            .Hide = False
                            .isMandatory = True
                            .Read_Only = True
                            .TabIndex = 64
                        End With

                    End With

                    ' The structure is built from the modified template in memory; nothing shown
                    ' here writes the template changes back.
                    _RetVal = New CLS_BookStructure("eFacturas", _BookInfo, "", _Template)

                End If
            Else
                Throw New Exception("No encontré el book especificado.")
            End If

        Catch ex As Exception
            ' Every failure, including the missing-book error above, is logged to the console and
            ' rethrown as a new exception whose message carries the method name as a prefix.
            Dim _Msg As String = String.Format("CLS_OperacionBAL.GetConfigurationIvaEnDetalle: {0}", ex.Message)
            Console.WriteLine(_Msg)
            Throw New Exception(_Msg)
        End Try

        Return _RetVal
    End Function
    ''' <summary>
    ''' Este metodo obtiene la configuración para la addenda de soriana
    ''' </summary>
    Public Function GetConfigurationAddendaSoriana(ByVal BookId As Integer) As CLS_BookStructure
        Dim _Book As CLS_Book
        Dim _Template As CLS_Template
        Dim _RetVal As CLS_BookStructure = Nothing
        Try
            If BookId > 0 Then
                _Book = New CLS_Book
                Dim _BookInfo As CLS_BookInfo = _Book.GetBook(BookId)
                _Template = New CLS_Template(_BookInfo.TemplateId)

                If _Template.Id > 0 Then
                    With _Template.Fields
                        ' The detail discount-percentage field is fetched from the template, and a
                        ' new empty field is created when the template has none.
                        Dim _Field As CLS_Template_Fields = .GetField("PorcDstoDet", "D"c)
                        If _Field Is Nothing Then
                            _Field = New CLS_Template_Fields
                        End If
                        With _Field
                        End With
                        ' A field with Id 0 is added to the template's field collection before the
                        ' structure is built.
                        If _Field.Id = 0 Then
                            .Add(_Field)
                        End If

                    End With

                    _RetVal = New CLS_BookStructure("eFacturas", _BookInfo, "", _Template)

                End If
            Else
                Throw New Exception("No encontré el book especificado.")
            End If

        Catch ex As Exception
            ' Errors are reported and wrapped the same way as in GetConfigurationIvaEnDetalle,
            ' prefixed with this method's name.
            Dim _Msg As String = String.Format("CLS_OperacionBAL.GetConfigurationAddendaSoriana: {0}", ex.Message)
            Console.WriteLine(_Msg)
            Throw New Exception(_Msg)
        End Try

        Return _RetVal
    End Function

    ''' <summary>
    ''' Valida que los totales y conceptos facturados no excedan del maximo permito
    ''' </summary>
    Public Function EsPrefacturaValida(OperacionInfo As CLS_OperacionInfo) As Boolean
        Try
            If OperacionInfo.TipoComprobante Is Nothing Then
                Throw New Exception("No especificó el tipo de operacion de la prefactura.")
            End If

            ' A missing or empty detail list is rejected before any totals are summed.
            If OperacionInfo.Detalle Is Nothing OrElse OperacionInfo.Detalle.Count <= 0 Then
                Throw New Exception("Su prefactura no tiene conceptos [Detalle].")
            End If
            Dim _ImporteTotalDetalle As Decimal = 0
            Dim _IvaTotal As Decimal = 0
            Dim _ISHTotal As Decimal = Round(OperacionInfo.ISHImporte, 2)
            Dim _ImpLocRetenidoTotal As Decimal = Round(OperacionInfo.ImpLocRetenidoImporte, 2)
            Dim _IvaIepsTotal As Decimal = 0
            Dim _RetencionTotal As Decimal = 0

            Dim _DescuentoTotal As Decimal = 0

            For Each _Detalle As CLS_OperacionDetalleInfo In OperacionInfo.Detalle
                ' Lines flagged ExcluirDelCFD do not count toward any total and are also exempt
                ' from the product-key check.
                If Not (_Detalle.ExcluirDelCFD) Then
                    _ImporteTotalDetalle += _Detalle.Importe
                    _IvaTotal += _Detalle.IvaImporte
                    ' This sum holds IVA plus IEPS per line, and it is the tax figure used in the
                    ' related-documents total below.
                    _IvaIepsTotal += _Detalle.IvaImporte + _Detalle.IepsImporte
                    _RetencionTotal += _Detalle.IepsRetImporte + _Detalle.ISRRetImporte + _Detalle.IVARetImporte
                    _DescuentoTotal += _Detalle.DescuentoImporte
                End If
                ' Under version "3.3" each included line must carry an Identificacion value; the
                ' first line without one stops validation with its description in the message.
                If OperacionInfo.Version = "3.3" Then
                    If Not _Detalle.ExcluirDelCFD AndAlso String.IsNullOrEmpty(_Detalle.Identificacion) Then
                        Throw New Exception(String.Format("El producto {0} no tiene clave de producto", _Detalle.Descripcion))
                    End If
                End If
            Next
            ' Under the Soldenia interface the subtotal is not compared with the lines at all.
            ' Otherwise, Traslado vouchers are also exempt from the comparison.
            If gSystemConfig.InterfaseType = CLS_ConfiguracionInfo.eInterfaseType.Soldenia Then


            Else
                If Not (OperacionInfo.TipoComprobante.TipoOperacion = TipoOperacion.Traslado) Then
                    Dim _SumaSubtotalDifence = Math.Abs(_ImporteTotalDetalle - OperacionInfo.Subtotal)
                    If _SumaSubtotalDifence > 0.09 Then
                        Throw New Exception($"El subtotal calculado por conceptos [Detalle] no cuadra con el Subtotal especificado en el encabezado de la prefactura ({_SumaSubtotalDifence}).")
                    End If
                End If
            End If

            ' The related-documents check applies only for relation type "01" with a non-empty
            ' related UUID.
            If OperacionInfo.TipoRelacionCFDIRelacionado = "01" AndAlso OperacionInfo.UUIDCFDIRelacionado <> "" Then
                Dim _DocumentoRelacionBAL As New CLS_DocumentoRelacionBAL
                Dim _ListaDocumentosRelacion As List(Of CLS_DocumentoRelacionInfo) = _DocumentoRelacionBAL.GetDocumentoRelacionTable(OperacionInfo.BookId, OperacionInfo.Id)
                If _ListaDocumentosRelacion IsNot Nothing AndAlso _ListaDocumentosRelacion.Count > 0 Then
                    ' The running sum starts as a Double because 0.0 is a Double literal, so each
                    ' Monto is added in floating point.
                    Dim _SumaImportesUUIDAnterior = 0.0

                    For Each _DR As CLS_DocumentoRelacionInfo In _ListaDocumentosRelacion
                        _SumaImportesUUIDAnterior = _SumaImportesUUIDAnterior + _DR.Monto
                    Next
                    ' Total = lines + IVA/IEPS - retentions + ISH - local retained tax -
                    ' discounts, rounded to 2 places; for example 1000 + 160 - 0 + 0 - 0 - 0 =
                    ' 1160.
                    Dim _Total As Double = CDbl(Round((_ImporteTotalDetalle + _IvaIepsTotal) - _RetencionTotal + _ISHTotal - _ImpLocRetenidoTotal - _DescuentoTotal, 2))
                    ' One-sided test: with a total of 1160, related amounts summing to 1000 give
                    ' 160 and throw, while amounts summing to 1200 give -40 and pass.
                    If _Total - Round(_SumaImportesUUIDAnterior, 2) > 0.09 Then
                        Throw New Exception($"El total de la prefactura {_Total} no cuadra con la suma de los montos de los Documentos Relacionados {_SumaImportesUUIDAnterior}. Favor de editar la prefactura o los Documentos Relacionados")
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ' All validation failures end up here, are logged to the console and leave as a new
            ' exception carrying only the original message text.
            Dim _Msg As String = String.Format("CLS_OperacionBAL.EsPrefacturaValida: {0}", ex.Message)
            Console.WriteLine(_Msg)
            Throw New Exception(_Msg)
        End Try
    End Function
End Class
