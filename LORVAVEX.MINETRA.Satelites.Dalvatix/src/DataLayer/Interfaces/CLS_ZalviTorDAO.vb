Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Interfaces
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Taxes
Imports LORVAVEX.PROCNASA.Funciones
Namespace DataLayer.Interfaces
    Public Class CLS_ZalviTorDAO
        Inherits CLS_GenericSQLInterfaseDAO
        ''' <summary>
        ''' The connection string is handed unchanged to the base class constructor.
        ''' </summary>
        Public Sub New(SQLConnString As String)
            MyBase.New(SQLConnString)
        End Sub
        ''' <summary>
        ''' Each .cpo file gets its own Try, so only configuration errors and directory-listing
        ''' errors escape this method. Those are wrapped by the outer Catch.
        ''' </summary>
        Public Sub ImportDocuments()
            Try

                ' gSystemConfig is shared global state. Both InputDirectory and SucursalPrefix are
                ' read from it on every run.
                If gSystemConfig IsNot Nothing Then
                    If Not String.IsNullOrEmpty(gSystemConfig.InputDirectory) Then

                        ' Declared outside the loop so the per-file Catch can pass it to the error
                        ' file mover. It is only assigned once a file's series folder has passed
                        ' the path check.
                        Dim rutaDestino As String = ""
                        ' With a three-letter extension pattern, GetFiles can also match longer
                        ' extensions such as ".cpox". This is why the extension is checked again
                        ' case-insensitively inside the loop.
                        Dim flist As String() = IO.Directory.GetFiles(gSystemConfig.InputDirectory, "*.cpo")
                        If flist IsNot Nothing AndAlso flist.Length > 0 Then
                            For Each f As String In flist
                                Dim finfo As New IO.FileInfo(f)
                                ' The readers are declared outside the inner Try so the Catch can
                                ' close whichever of them was opened.
                                Dim mdigFile As IO.StreamReader = Nothing
                                Dim mtxtFile As IO.StreamReader = Nothing
                                Try
                                    If String.Compare(finfo.Extension, ".cpo", True) = 0 Then
                                        ' The companion name swaps the extension text. For
                                        ' example, "C:\in\A100.cpo" becomes "C:\in\A100.dig".
                                        Dim mdigName As String = Replace(finfo.FullName, finfo.Extension, ".dig")
                                        Dim mtxtName As String = finfo.FullName
                                        ' When either file of the pair is absent, the Else branch
                                        ' throws. That exception is caught per file, so the pair
                                        ' is reported and skipped.
                                        If IO.File.Exists(mdigName) AndAlso IO.File.Exists(mtxtName) Then
                                            ' Both files are read with the platform default
                                            ' encoding rather than UTF-8 detection.
                                            mdigFile = New IO.StreamReader(mdigName, System.Text.Encoding.Default)
                                            mtxtFile = New IO.StreamReader(mtxtName, System.Text.Encoding.Default)
                                            Dim mstr As String
                                            Dim mcamposDig As String()
                                            Dim mline As String
                                            If mdigFile IsNot Nothing Then
                                                mstr = mdigFile.ReadToEnd
                                                If mstr IsNot Nothing Then
                                                    ' The whole .dig content becomes one positional
                                                    ' field list. Index 3 holds the series, which is
                                                    ' reused later for the destination folder. Indexes 0
                                                    ' and 5 are not read here.
                                                    mcamposDig = mstr.Split(";")

                                                    Dim mdoc As New CLS_InterfaseGenericOperationInfo
                                                    With mdoc
                                                        .TipoComprobante.Descripcion = GetStringValue(mcamposDig, 1)
                                                        .FolioNumber = GetDecimalValue(mcamposDig, 2)
                                                        .FolioSerie = GetStringValue(mcamposDig, 3)
                                                        ' Convert.ToInt32 on a Decimal rounds half to even.
                                                        ' For example, 4.5 gives branch Id 4 and 5.5 gives
                                                        ' 6.
                                                        .Sucursal.Id = Convert.ToInt32(GetDecimalValue(mcamposDig, 4))
                                                        .FormaPago = GetStringValue(mcamposDig, 6)
                                                        .CondicionesPago = GetStringValue(mcamposDig, 7)
                                                        .MetodoPago = GetStringValue(mcamposDig, 8)
                                                        .MotivoDescuento = GetStringValue(mcamposDig, 9)
                                                        .Moneda = GetStringValue(mcamposDig, 10)
                                                        .Paridad = GetDecimalValue(mcamposDig, 11)
                                                        .NumeroControl = GetStringValue(mcamposDig, 12)
                                                        .NumeroOrden = GetStringValue(mcamposDig, 13)
                                                        .NumeroRemision = GetStringValue(mcamposDig, 14)
                                                        .Receptor.ClaveCliente = GetStringValue(mcamposDig, 15)
                                                        .Receptor.Rfc = GetStringValue(mcamposDig, 16)
                                                        .Receptor.NombreComercial = GetStringValue(mcamposDig, 17)
                                                        .Receptor.RazonSocial = GetStringValue(mcamposDig, 18)
                                                        .Receptor.DomicilioFical.Calle = GetStringValue(mcamposDig, 19)
                                                        .Receptor.DomicilioFical.noExterior = GetStringValue(mcamposDig, 20)
                                                        .Receptor.DomicilioFical.noInterior = GetStringValue(mcamposDig, 21)
                                                        .Receptor.DomicilioFical.Referencia = GetStringValue(mcamposDig, 22)
                                                        .Receptor.DomicilioFical.Colonia = GetStringValue(mcamposDig, 23)
                                                        .Receptor.DomicilioFical.Localidad = GetStringValue(mcamposDig, 24)
                                                        .Receptor.DomicilioFical.Municipio = GetStringValue(mcamposDig, 25)
                                                        .Receptor.DomicilioFical.Estado = GetStringValue(mcamposDig, 26)
                                                        .Receptor.DomicilioFical.Pais = GetStringValue(mcamposDig, 27)
                                                        .Receptor.DomicilioFical.CodigoPostal = GetStringValue(mcamposDig, 28)
                                                        .Receptor.Email = GetStringValue(mcamposDig, 29)
                                                        .EntregarA.NombreComercial = GetStringValue(mcamposDig, 30)
                                                        .EntregarA.RazonSocial = GetStringValue(mcamposDig, 31)
                                                        .EntregarA.DomicilioFical.Calle = GetStringValue(mcamposDig, 32)
                                                        .EntregarA.DomicilioFical.Estado = GetStringValue(mcamposDig, 33)
                                                        .Subtotal = GetDecimalValue(mcamposDig, 34)
                                                        .DescuentoPorciento = GetDecimalValue(mcamposDig, 35)
                                                        .DescuentoImporte = GetDecimalValue(mcamposDig, 36)
                                                        .IvaRetenido = GetDecimalValue(mcamposDig, 37)
                                                        .IsrRetenido = GetDecimalValue(mcamposDig, 38)
                                                        .TasaIva = GetDecimalValue(mcamposDig, 39)
                                                        .TotalIva = GetDecimalValue(mcamposDig, 40)
                                                        ' ISH starts at zero. It can later be overwritten by
                                                        ' the optional fields 56 and 57 and then by the
                                                        ' HOTEL rule.
                                                        .ISHPorciento = 0
                                                        .ISHImporte = 0
                                                        .TotalImporte = GetDecimalValue(mcamposDig, 41)
                                                        .Estatus = GetStringValue(mcamposDig, 42)
                                                        .Observaciones1 = GetStringValue(mcamposDig, 43)
                                                        .Observaciones2 = GetStringValue(mcamposDig, 44)
                                                        .Observaciones3 = GetStringValue(mcamposDig, 45)
                                                        .Observaciones4 = GetStringValue(mcamposDig, 46)
                                                        .Observaciones5 = GetStringValue(mcamposDig, 47)
                                                        .ExtraNumerico1 = GetDecimalValue(mcamposDig, 48)
                                                        .ExtraNumerico2 = GetDecimalValue(mcamposDig, 49)
                                                        .ExtraNumerico3 = GetDecimalValue(mcamposDig, 50)
                                                        .ExtraNumerico4 = GetDecimalValue(mcamposDig, 51)
                                                        .ExtraNumerico5 = GetDecimalValue(mcamposDig, 52)
                                                        ' The length guards let shorter .dig layouts load
                                                        ' with these trailing fields left at their defaults.
                                                        ' For example, a file with 55 fields (indexes 0 to
                                                        ' 54) sets esEditable and IepsPorciento but not
                                                        ' IepsImporte. esEditable is True only when field 53
                                                        ' equals exactly 1.
                                                        If mcamposDig.Length > 53 Then .esEditable = IIf(GetDecimalValue(mcamposDig, 53) = 1, True, False)
                                                        If mcamposDig.Length > 54 Then .IepsPorciento = GetDecimalValue(mcamposDig, 54)
                                                        If mcamposDig.Length > 55 Then .IepsImporte = GetDecimalValue(mcamposDig, 55)
                                                        If mcamposDig.Length > 56 Then .ISHPorciento = GetDecimalValue(mcamposDig, 56)
                                                        If mcamposDig.Length > 57 Then .ISHImporte = GetDecimalValue(mcamposDig, 57)
                                                        ' The stored name is the .cpo name, not the .dig
                                                        ' name.
                                                        .DalvatixFileNameTXT = finfo.Name
                                                        ' This runs after fields 56 and 57 have been read.
                                                        ' For the HOTEL prefix, ExtraNumerico1 and
                                                        ' ExtraNumerico2 therefore replace any ISH values
                                                        ' given in those fields.
                                                        If gSystemConfig.SucursalPrefix = "HOTEL" Then
                                                            .ISHPorciento = .ExtraNumerico1
                                                            .ISHImporte = .ExtraNumerico2
                                                        End If
                                                    End With
                                                    ' Only non-blank lines whose first character is ';'
                                                    ' are detail rows. Their field 0 is always empty,
                                                    ' index 1 is not read, and the data starts at index
                                                    ' 2. A line with leading spaces before the ';' is
                                                    ' skipped. The Trim check runs first so Substring is
                                                    ' never called on an empty line.
                                                    While Not mtxtFile.EndOfStream
                                                        mline = mtxtFile.ReadLine
                                                        Dim mcamposDet() As String = Split(mline, ";")
                                                        If mcamposDet IsNot Nothing Then
                                                            If mline.Trim <> String.Empty AndAlso mline.Substring(0, 1) = ";" Then
                                                                Dim mdet As New CLS_OperacionDetalleInfo With
                                                                    {.Cantidad = GetDecimalValue(mcamposDet, 2),
                                                                    .Unidades = GetStringValue(mcamposDet, 3),
                                                                    .Identificacion = GetStringValue(mcamposDet, 4),
                                                                    .Codigo = GetStringValue(mcamposDet, 5),
                                                                    .Descripcion = GetStringValue(mcamposDet, 6),
                                                                    .ValorUnitario = GetDecimalValue(mcamposDet, 7),
                                                                    .DescuentoPorciento = GetDecimalValue(mcamposDet, 8),
                                                                    .DescuentoImporte = GetDecimalValue(mcamposDet, 9),
                                                                    .IvaPorciento = GetDecimalValue(mcamposDet, 10),
                                                                    .IvaImporte = GetDecimalValue(mcamposDet, 11),
                                                                    .Importe = GetDecimalValue(mcamposDet, 12),
                                                                    .Observaciones = GetStringValue(mcamposDet, 13)}
                                                                ' The trailing detail fields 14 to 29 are optional,
                                                                ' using the same length-guard rule as the header.
                                                                With mdet
                                                                    If mcamposDet.Length > 14 Then .Pedimento = GetStringValue(mcamposDet, 14)
                                                                    If mcamposDet.Length > 15 Then .FhaPedimento = GetStringValue(mcamposDet, 15)
                                                                    If mcamposDet.Length > 16 Then .AduanaPedimento = GetStringValue(mcamposDet, 16)
                                                                    If mcamposDet.Length > 17 Then .IepsPorcentaje = GetDecimalValue(mcamposDet, 17)
                                                                    If mcamposDet.Length > 18 Then .IepsImporte = GetDecimalValue(mcamposDet, 18)
                                                                    If mcamposDet.Length > 19 Then .Observaciones2 = GetStringValue(mcamposDet, 19)
                                                                    If mcamposDet.Length > 20 Then .Observaciones3 = GetStringValue(mcamposDet, 20)
                                                                    If mcamposDet.Length > 21 Then .Observaciones4 = GetStringValue(mcamposDet, 21)
                                                                    If mcamposDet.Length > 22 Then .Observaciones5 = GetStringValue(mcamposDet, 22)
                                                                    If mcamposDet.Length > 23 Then .ExtraNumerico1 = GetDecimalValue(mcamposDet, 23)
                                                                    If mcamposDet.Length > 24 Then .ExtraNumerico2 = GetDecimalValue(mcamposDet, 24)
                                                                    If mcamposDet.Length > 25 Then .ExtraNumerico3 = GetDecimalValue(mcamposDet, 25)
                                                                    If mcamposDet.Length > 26 Then .ExtraNumerico4 = GetDecimalValue(mcamposDet, 26)
                                                                    If mcamposDet.Length > 27 Then .ExtraNumerico5 = GetDecimalValue(mcamposDet, 27)
                                                                    ' Convert.ToBoolean on a Decimal gives True for any
                                                                    ' nonzero value, so 2 counts as True. This differs
                                                                    ' from esEditable, which requires exactly 1.
                                                                    If mcamposDet.Length > 28 Then .ExcluirDelCFD = Convert.ToBoolean(GetDecimalValue(mcamposDet, 28))
                                                                    If mcamposDet.Length > 29 Then .ExcluirDeImpresion = Convert.ToBoolean(GetDecimalValue(mcamposDet, 29))
                                                                End With
                                                                mdoc.Detalle.Add(mdet)
                                                            End If
                                                        End If
                                                    End While
                                                    ' Both readers are closed before the moves below,
                                                    ' because files held open by a reader cannot be
                                                    ' moved.
                                                    mdigFile.Close()
                                                    mtxtFile.Close()
                                                    mdigFile.Dispose()
                                                    mtxtFile.Dispose()
                                                    ' The base folder is the input directory as returned
                                                    ' by mod_path_, followed by an underscore, the
                                                    ' four-digit year and the two-digit month of the
                                                    ' current date.
                                                    Dim mbaseDestino As String = String.Format("{0}{1}", mod_path_(gSystemConfig.InputDirectory), Format(Now(), "_yyyyMM"))
                                                    ' The trimmed series from .dig field 3 becomes a
                                                    ' subfolder. For example, a series of "..\x"
                                                    ' resolves outside the base folder and is rejected
                                                    ' by the check below. The exception that results is
                                                    ' handled by the per-file Catch.
                                                    Dim mrutaSerie As String = String.Format("{0}\{1}", mbaseDestino, mcamposDig(3).Trim)
                                                    If Not IsPathInsideFolder(mbaseDestino, mrutaSerie) Then
                                                        Throw New Exception(String.Format("La serie '{0}' no es válida para la ruta de destino.", mcamposDig(3).Trim))
                                                    End If
                                                    rutaDestino = mrutaSerie
                                                    ' CreateDirectory also creates the monthly base
                                                    ' folder when it does not exist yet.
                                                    If Not IO.Directory.Exists(rutaDestino) Then
                                                        IO.Directory.CreateDirectory(rutaDestino)
                                                    End If
                                                    ' The .dig copy is stored with an uppercase ".DIG"
                                                    ' extension. Existing files with either destination
                                                    ' name are deleted first, because File.Move fails
                                                    ' when the target already exists.
                                                    Dim mfilename As String = IO.Path.Combine(rutaDestino, Replace(finfo.Name, finfo.Extension, ".DIG"))
                                                    Dim mfilenametxt As String = IO.Path.Combine(rutaDestino, finfo.Name)
                                                    If IO.File.Exists(mfilename) Then IO.File.Delete(mfilename)
                                                    If IO.File.Exists(mfilenametxt) Then IO.File.Delete(mfilenametxt)
                                                    IO.File.Move(mdigName, mfilename)
                                                    IO.File.Move(mtxtName, mfilenametxt)
                                                    ' Insert runs only after both files have been moved.
                                                    ' If it fails, the Catch receives a rutaDestino that
                                                    ' points to where the files now are.
                                                    Insert(mdoc)
                                                End If
                                            End If

                                        Else
                                            Throw New Exception("No encontré la tabla de detalle.")
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' The readers are released here before the error handlers
                                    ' below run, since the failure may have happened while they
                                    ' were still open.
                                    If mdigFile IsNot Nothing Then
                                        mdigFile.Close()
                                        mdigFile.Dispose()
                                    End If
                                    If mtxtFile IsNot Nothing Then
                                        mtxtFile.Close()
                                        mtxtFile.Dispose()
                                    End If
                                    ' The event text has the form
                                    ' "ErrorImportacion:A100.cpo:<message>". The error is not
                                    ' rethrown, so the loop continues with the next file.
                                    Dim neventName As String = "ErrorImportacion:" & finfo.Name & ":" & ex.Message
                                    ex = New CoreException(ex.Message, neventName)
                                    CoreException.CoreException_MoverArchivosImportacion_AError(finfo.Name, rutaDestino)
                                    CoreException.CoreException_EnviarCorreoError("ErrorImportacion:" & finfo.Name, "")
                                    SetNewMensaje(neventName)
                                End Try
                            Next
                        End If

                    Else
                        Throw New Exception("Debe indicar el directorio de entrada de la interface.")
                    End If
                Else
                    Throw New Exception("Debe completar la configuración de la interface.")
                End If
            Catch ex As Exception
                ' Only configuration or directory-listing failures reach this handler. It prefixes
                ' the message with the method name, writes it to the console and throws it again.
                Dim mMensaje As String = String.Format("CLS_FilesGenericDAO.ImportDocuments: {0}", ex.Message)
                Console.WriteLine(mMensaje)
                Throw New Exception(mMensaje)
            End Try
        End Sub

        ''' <summary>
        ''' Both paths are made absolute with GetFullPath, which resolves ".." segments, and
        ''' trailing separators are trimmed. The candidate counts as inside when it equals the base
        ''' or starts with the base plus a separator, ignoring case. The separator matters:
        ''' "C:\b\AB" starts with "C:\b\A" but not with "C:\b\A\", so it is rejected. An empty
        ''' series yields a path equal to the base and is accepted.
        ''' </summary>
        Private Function IsPathInsideFolder(baseFolder As String, candidatePath As String) As Boolean
            Dim mbase As String = IO.Path.GetFullPath(baseFolder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            Dim mcandidate As String = IO.Path.GetFullPath(candidatePath).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            Return String.Equals(mcandidate, mbase, StringComparison.OrdinalIgnoreCase) OrElse
                mcandidate.StartsWith(mbase & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Reads whatever remains in the reader and splits it on '|', keeping empty fields, so
        ''' "a|b||c" gives four items. It returns Nothing when no reader is given.
        ''' </summary>
        Private Function SplitDataIntoStrings(mFile As IO.StreamReader) As String()
            Dim mstr As String
            Dim mcampos As String() = Nothing
            If mFile IsNot Nothing Then
                mstr = mFile.ReadToEnd
                If mstr IsNot Nothing Then
                    mcampos = mstr.Split("|")
                End If
            End If
            Return mcampos
        End Function
    End Class
End Namespace
