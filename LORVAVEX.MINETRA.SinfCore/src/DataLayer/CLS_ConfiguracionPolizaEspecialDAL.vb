' Reads one special accounting-policy configuration record from a header table and maps it into a
' CLS_ConfiguracionPolizaEspecialInfo. The constructor copies the connection string from the
' global configuration when one is available. Both public GetEntityObject overloads use that
' connection to look up the header table for BookName, run a query and pass the first row to the
' private row mapper. Any failure is written to the console and thrown again as a new plain
' Exception, whose message starts with the class and method name and which keeps no inner
' exception. If the global configuration gave no connection string, set ConnectionString before
' any read.
Imports LORVAVEX.MINETRA.SinfCore.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.BusinessLayer.eBOOK.INFO
Imports LORVAVEX.PROCNASA
Namespace DataLayer
Public Class CLS_ConfiguracionPolizaEspecialDAL

#Region "Variables"
    ''' <summary>
    ''' Stays Nothing unless the constructor or the property setter assigns it.
    ''' </summary>
    Private m_ConnectionString As String
#End Region

#Region "Constants"
    ''' <summary>
    ''' The book key that GetHeaderTableName resolves to the physical header table. It also appears
    ''' in the "table not found" error text.
    ''' </summary>
    Public Const BookName As String = "sinfConfiguracionPolizasSOLDENIA"
#End Region

#Region "Properties"
    Public Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal value As String)
            m_ConnectionString = value
        End Set
    End Property
#End Region

#Region "Constructors"
    Public Sub New()
        ' Copies the value only when the configuration object exists and its string is non-empty.
        ' Otherwise ConnectionString stays Nothing and the caller has to set it.
        If LORVAVEX.PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)=False Then
            ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString.ToString
        End If
    End Sub
#End Region

#Region "Methods"

#Region "GetEntityObject"
    ''' <summary>
    ''' Returns the first row with num_doc &gt; 0, whatever its Clave, or Nothing when there is no
    ''' such row. The query uses top 1 with no ORDER BY, so the database decides which qualifying
    ''' row comes back.
    ''' </summary>
    Public Function GetEntityObject() As CLS_ConfiguracionPolizaEspecialInfo
        Dim objResult As CLS_ConfiguracionPolizaEspecialInfo = Nothing

        Try
            Dim strSQLTableName As String = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, ConnectionString)

            ' An empty or Nothing table name means the book could not be resolved.
            If Not String.IsNullOrEmpty(strSQLTableName) Then
                ' The num_doc > 0 condition leaves out rows whose document number is zero or
                ' negative.
                Dim dt As DataTable = SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT top 1 * FROM {0} WHERE num_doc > 0", strSQLTableName), ConnectionString)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    objResult = GetEntityObject(dt.Rows(0))
                End If
            Else
                ' This is thrown inside the Try, so the Catch below wraps it. The final message
                ' reads "CLS_ConfiguracionPolizaEspecialDAL.GetEntityObject: No encontré la tabla
                ' de encabezado del book sinfConfiguracionPolizasSOLDENIA".
                Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
            End If
        Catch ex As System.Exception
            Dim msgError As String = String.Format("CLS_ConfiguracionPolizaEspecialDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msgError)
            ' Only the message survives. Callers cannot tell a missing table from a database or
            ' mapping error by exception type.
            Throw New Exception(msgError)
        End Try

        ' Nothing here means the query succeeded but no row matched, so callers must check for it.
        Return objResult
    End Function

    ''' <summary>
    ''' Looks up the record by Clave. The key is trimmed and each single quote is doubled before it
    ''' goes into the SQL literal. For example, " A'B " becomes Clave='A''B'. A Nothing Clave fails
    ''' at Clave.Trim, and that error is wrapped like the others. If several rows share the key,
    ''' only the first returned row is mapped.
    ''' </summary>
    Public Function GetEntityObject(ByVal Clave As String) As CLS_ConfiguracionPolizaEspecialInfo
        Dim objResult As CLS_ConfiguracionPolizaEspecialInfo = Nothing

        Try
            Dim strSQLTableName As String = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, ConnectionString)

            If Not String.IsNullOrEmpty(strSQLTableName) Then
                ' The key is embedded as a string literal rather than passed as a parameter. The
                ' quote doubling is the only escaping applied to it.
                Dim dt As DataTable = SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE (num_doc > 0) AND (Clave='{1}')", strSQLTableName, Clave.Trim.Replace("'", "''")), ConnectionString)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    objResult = GetEntityObject(dt.Rows(0))
                End If
            Else
                Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
            End If
        Catch ex As System.Exception
            Dim msgError As String = String.Format("CLS_ConfiguracionPolizaEspecialDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msgError)
            Throw New Exception(msgError)
        End Try

        Return objResult
    End Function

    ''' <summary>
    ''' Maps one header row onto a new info object by column name. A column missing from the table
    ''' raises an error, which is wrapped below. A DBNull value leaves that property at its default.
    ''' </summary>
    Private Function GetEntityObject(ByVal Row As DataRow) As CLS_ConfiguracionPolizaEspecialInfo

        Try
            If Row IsNot Nothing Then

                Dim objResult As New CLS_ConfiguracionPolizaEspecialInfo

                With objResult
                    ' CInt converts NUM_DOC into Id. A non-numeric value or one outside the Int32
                    ' range throws, and that error is wrapped like any other.
                    If Not IsDBNull(Row("NUM_DOC")) Then .Id = CInt(Row("NUM_DOC"))
                    If Not IsDBNull(Row("Clave")) Then .Clave = CStr(Row("Clave"))

                    ' The remaining columns come in pairs, an account column (Cta...) and a
                    ' department column (Depto...). Each pair appears once for the _cargo side and
                    ' once for the _credito side, and CStr copies each value as text. Abbreviated
                    ' column names such as Gr, Ex, Desc and Suc map to longer property names. A
                    ' typo on either side only shows up at run time.
                    If Not IsDBNull(Row("CtaIngresoGr_cargo")) Then .CuentaIngresoGravado_cargo = CStr(Row("CtaIngresoGr_cargo"))
                    If Not IsDBNull(Row("DeptoIngresoGr_cargo")) Then .DeptoIngresoGravado_cargo = CStr(Row("DeptoIngresoGr_cargo"))

                    If Not IsDBNull(Row("CtaIngresoGr_credito")) Then .CuentaIngresoGravado_credito = CStr(Row("CtaIngresoGr_credito"))
                    If Not IsDBNull(Row("DeptoIngresoGr_credito")) Then .DeptoIngresoGravado_credito = CStr(Row("DeptoIngresoGr_credito"))

                    If Not IsDBNull(Row("CtaIngresoEx_cargo")) Then .CuentaIngresoExento_cargo = CStr(Row("CtaIngresoEx_cargo"))
                    If Not IsDBNull(Row("DeptoIngresoEx_cargo")) Then .DeptoIngresoExento_cargo = CStr(Row("DeptoIngresoEx_cargo"))

                    If Not IsDBNull(Row("CtaIngresoEx_credito")) Then .CuentaIngresoExento_credito = CStr(Row("CtaIngresoEx_credito"))
                    If Not IsDBNull(Row("DeptoIngresoEx_credito")) Then .DeptoIngresoExento_credito = CStr(Row("DeptoIngresoEx_credito"))

                    If Not IsDBNull(Row("CtaDescPlazaGr_cargo")) Then .CuentaDescuentoPlazaGravado_cargo = CStr(Row("CtaDescPlazaGr_cargo"))
                    If Not IsDBNull(Row("DeptoDescPlazaGr_cargo")) Then .DeptoDescuentoPlazaGravado_cargo = CStr(Row("DeptoDescPlazaGr_cargo"))

                    If Not IsDBNull(Row("CtaDescPlazaGr_credito")) Then .CuentaDescuentoPlazaGravado_credito = CStr(Row("CtaDescPlazaGr_credito"))
                    If Not IsDBNull(Row("DeptoDescPlazaGr_credito")) Then .DeptoDescuentoPlazaGravado_credito = CStr(Row("DeptoDescPlazaGr_credito"))

                    If Not IsDBNull(Row("CtaDescPlazaEx_cargo")) Then .CuentaDescuentoPlazaExento_cargo = CStr(Row("CtaDescPlazaEx_cargo"))
                    If Not IsDBNull(Row("DeptoDescPlazaEx_cargo")) Then .DeptoDescuentoPlazaExento_cargo = CStr(Row("DeptoDescPlazaEx_cargo"))

                    If Not IsDBNull(Row("CtaDescPlazaEx_credito")) Then .CuentaDescuentoPlazaExento_credito = CStr(Row("CtaDescPlazaEx_credito"))
                    If Not IsDBNull(Row("DeptoDescPlazaEx_credito")) Then .DeptoDescuentoPlazaExento_credito = CStr(Row("DeptoDescPlazaEx_credito"))

                    If Not IsDBNull(Row("CtaDescSucGr_cargo")) Then .CuentaDescuentoSucursalGravado_cargo = CStr(Row("CtaDescSucGr_cargo"))
                    If Not IsDBNull(Row("DeptoDescSucGr_cargo")) Then .DeptoDescuentoSucursalGravado_cargo = CStr(Row("DeptoDescSucGr_cargo"))

                    If Not IsDBNull(Row("CtaDescSucGr_credito")) Then .CuentaDescuentoSucursalGravado_credito = CStr(Row("CtaDescSucGr_credito"))
                    If Not IsDBNull(Row("DeptoDescSucGr_credito")) Then .DeptoDescuentoSucursalGravado_credito = CStr(Row("DeptoDescSucGr_credito"))

                    If Not IsDBNull(Row("CtaDescSucEx_cargo")) Then .CuentaDescuentoSucursalExento_cargo = CStr(Row("CtaDescSucEx_cargo"))
                    If Not IsDBNull(Row("DeptoDescSucEx_cargo")) Then .DeptoDescuentoSucursalExento_cargo = CStr(Row("DeptoDescSucEx_cargo"))

                    If Not IsDBNull(Row("CtaDescSucEx_credito")) Then .CuentaDescuentoSucursalExento_credito = CStr(Row("CtaDescSucEx_credito"))
                    If Not IsDBNull(Row("DeptoDescSucEx_credito")) Then .DeptoDescuentoSucursalExento_credito = CStr(Row("DeptoDescSucEx_credito"))

                    If Not IsDBNull(Row("CtaDescForaneoGr_cargo")) Then .CuentaDescuentoForaneoGravado_cargo = CStr(Row("CtaDescForaneoGr_cargo"))
                    If Not IsDBNull(Row("DeptoDescForaneoGr_cargo")) Then .DeptoDescuentoForaneoGravado_cargo = CStr(Row("DeptoDescForaneoGr_cargo"))

                    If Not IsDBNull(Row("CtaDescForaneoGr_credito")) Then .CuentaDescuentoForaneoGravado_credito = CStr(Row("CtaDescForaneoGr_credito"))
                    If Not IsDBNull(Row("DeptoDescForaneoGr_credito")) Then .DeptoDescuentoForaneoGravado_credito = CStr(Row("DeptoDescForaneoGr_credito"))

                    If Not IsDBNull(Row("CtaDescForaneoEx_cargo")) Then .CuentaDescuentoForaneoExento_cargo = CStr(Row("CtaDescForaneoEx_cargo"))
                    If Not IsDBNull(Row("DeptoDescForaneoEx_cargo")) Then .DeptoDescuentoForaneoExento_cargo = CStr(Row("DeptoDescForaneoEx_cargo"))

                    If Not IsDBNull(Row("CtaDescForaneoEx_credito")) Then .CuentaDescuentoForaneoExento_credito = CStr(Row("CtaDescForaneoEx_credito"))
                    If Not IsDBNull(Row("DeptoDescForaneoEx_credito")) Then .DeptoDescuentoForaneoExento_credito = CStr(Row("DeptoDescForaneoEx_credito"))

                    ' In the last two groups the column name keeps its middle part unchanged, so
                    ' for example CtaIEPS_cargo maps to CuentaIEPS_cargo.
                    If Not IsDBNull(Row("CtaIEPS_cargo")) Then .CuentaIEPS_cargo = CStr(Row("CtaIEPS_cargo"))
                    If Not IsDBNull(Row("DeptoIEPS_cargo")) Then .DeptoIEPS_cargo = CStr(Row("DeptoIEPS_cargo"))

                    If Not IsDBNull(Row("CtaIEPS_credito")) Then .CuentaIEPS_credito = CStr(Row("CtaIEPS_credito"))
                    If Not IsDBNull(Row("DeptoIEPS_credito")) Then .DeptoIEPS_credito = CStr(Row("DeptoIEPS_credito"))

                    If Not IsDBNull(Row("CtaIVA_cargo")) Then .CuentaIVA_cargo = CStr(Row("CtaIVA_cargo"))
                    If Not IsDBNull(Row("DeptoIVA_cargo")) Then .DeptoIVA_cargo = CStr(Row("DeptoIVA_cargo"))

                    If Not IsDBNull(Row("CtaIVA_credito")) Then .CuentaIVA_credito = CStr(Row("CtaIVA_credito"))
                    If Not IsDBNull(Row("DeptoIVA_credito")) Then .DeptoIVA_credito = CStr(Row("DeptoIVA_credito"))

                End With

                Return objResult
            Else
                ' A Nothing row is reported here. When this method is called from a public
                ' overload, the message gets the class prefix twice, for example
                ' "CLS_ConfiguracionPolizaEspecialDAL.GetEntityObject:
                ' CLS_ConfiguracionPolizaEspecialDAL.GetEntityObject: No recibí el parámetro
                ' correctamente.".
                Throw New Exception("No recibí el parámetro correctamente.")
            End If
        Catch ex As System.Exception
            ' This wraps mapping errors such as a missing column or a failed conversion, and a
            ' public caller then wraps them once more.
            Dim msgError As String = String.Format("CLS_ConfiguracionPolizaEspecialDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msgError)
            Throw New Exception(msgError)
        End Try

        Return Nothing 'No llega hasta este punto
    End Function
#End Region

#End Region



End Class
End Namespace
