' Reads one configuration record from the header table of a book and copies its row into a
' CLS_ConfiguracionPolizaEspecialInfo entity. The constructor takes the connection string from the
' global configuration when one is present. Both public GetEntityObject overloads resolve the
' header table name through GetHeaderTableName, query it with ExecuteDatatable and pass the first
' returned row to the private row overload. Each method catches any error, writes it to the
' console with the class and method name in front, and throws a new plain Exception with that
' text. All queries read ConnectionString when they run, so a value set through the property after
' construction replaces the one from the configuration.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace DataLayer
Public Class CLS_ConfiguracionPolizaEspecialDAL

#Region "Constantes"

    ''' <summary>
    ''' Key handed to GetHeaderTableName to find the physical header table; it also appears in the
    ''' message when no table is found.
    ''' </summary>
    Public Const BookName As String = "sinfConfiguracionPolizasSOLDENIA"

#End Region

#Region "Variables Locales"

    ''' <summary>
    ''' Stays Nothing when the global configuration is missing or its connection string is empty.
    ''' </summary>
    Private m_ConnectionString As String
#End Region


#Region "Propiedades"

    Public Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal Value As String)
            m_ConnectionString = Value
        End Set
    End Property

#End Region


    Sub New()
        ' The outer test guards against a missing CONFIG object. The inner test skips an empty
        ' string, so ConnectionString keeps its previous value instead of becoming empty.
        If Not PROCNASA.GLOBAL.CONFIG Is Nothing Then
            If Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                Me.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString.ToString()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the first row with num_doc greater than zero, or Nothing when the table has no such
    ''' row. A missing table is an error, but a missing row is not.
    ''' </summary>
    Public Function GetEntityObject() As EntityObjects.CLS_ConfiguracionPolizaEspecialInfo

        Dim Result As EntityObjects.CLS_ConfiguracionPolizaEspecialInfo = Nothing

        Try
            ' An empty or Nothing name goes to the Throw in the Else branch. The Catch below then
            ' wraps it, giving "CLS_ConfiguracionPolizaEspecialDAL.GetEntityObject: No encontré la
            ' tabla…".
            Dim TableName As String = eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, Me.ConnectionString)

            If Not String.IsNullOrEmpty(TableName) Then
                ' The table name comes from GetHeaderTableName and is placed directly into the SQL
                ' text.
                Dim SQL As String = String.Format("SELECT top 1 * FROM {0} WHERE num_doc > 0", TableName)
                Dim DT As DataTable = DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(SQL, Me.ConnectionString)

                ' When the query returns Nothing or zero rows, Result stays Nothing and is
                ' returned without an error.
                If Not DT Is Nothing AndAlso DT.Rows.Count > 0 Then
                    Result = GetEntityObject(DT.Rows(0))
                End If
            Else
                Throw New System.Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
            End If
        Catch ex As System.Exception
            Dim Message As String = String.Format("CLS_ConfiguracionPolizaEspecialDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New System.Exception(Message)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Looks up the record whose Clave matches the argument and returns the first matching row, or
    ''' Nothing when none matches. A Clave of Nothing fails at Trim, and the Catch below wraps that
    ''' error.
    ''' </summary>
    Public Function GetEntityObject(ByVal Clave As String) As EntityObjects.CLS_ConfiguracionPolizaEspecialInfo

        Dim Result As EntityObjects.CLS_ConfiguracionPolizaEspecialInfo = Nothing

        Try
            Dim TableName As String = eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, Me.ConnectionString)

            If Not String.IsNullOrEmpty(TableName) Then
                ' Trimming and doubling single quotes keeps the value inside the SQL literal. For
                ' example, " A'B " becomes 'A''B', which matches a stored Clave of A'B.
                ' Surrounding spaces in the argument therefore never reach the comparison.
                Dim SQL As String = String.Format("SELECT * FROM {0} WHERE (num_doc > 0) AND (Clave='{1}')", TableName, Clave.Trim().Replace("'", "''"))
                Dim DT As DataTable = DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(SQL, Me.ConnectionString)

                If Not DT Is Nothing AndAlso DT.Rows.Count > 0 Then
                    Result = GetEntityObject(DT.Rows(0))
                End If
            Else
                Throw New System.Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
            End If
        Catch ex As System.Exception
            Dim Message As String = String.Format("CLS_ConfiguracionPolizaEspecialDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New System.Exception(Message)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Maps one row onto a new entity. Every column is read by name, so a table without one of
    ''' these columns makes Row.Item throw, and the Catch wraps that error. A DBNull column leaves
    ''' the matching property at whatever the entity's constructor set.
    ''' </summary>
    Private Function GetEntityObject(Row As DataRow) As EntityObjects.CLS_ConfiguracionPolizaEspecialInfo

        Try
            If Not Row Is Nothing Then

                Dim Result As New EntityObjects.CLS_ConfiguracionPolizaEspecialInfo()

                With Result

                    ' NUM_DOC goes through CInt, so a value outside the Integer range or one that
                    ' cannot be converted raises an error here. The remaining columns are strings
                    ' read with CStr.
                    If Not IsDBNull(Row.Item("NUM_DOC")) Then .Id = CInt(Row.Item("NUM_DOC"))
                    If Not IsDBNull(Row.Item("Clave")) Then .Clave = CStr(Row.Item("Clave"))
                    ' Columns come in sets of four for each concept: account and department for
                    ' the cargo side, then account and department for the credito side. The short
                    ' column names map to longer property names, for example Gr to Gravado and Ex
                    ' to Exento.
                    If Not IsDBNull(Row.Item("CtaIngresoGr_cargo")) Then .CuentaIngresoGravado_cargo = CStr(Row.Item("CtaIngresoGr_cargo"))
                    If Not IsDBNull(Row.Item("DeptoIngresoGr_cargo")) Then .DeptoIngresoGravado_cargo = CStr(Row.Item("DeptoIngresoGr_cargo"))
                    If Not IsDBNull(Row.Item("CtaIngresoGr_credito")) Then .CuentaIngresoGravado_credito = CStr(Row.Item("CtaIngresoGr_credito"))
                    If Not IsDBNull(Row.Item("DeptoIngresoGr_credito")) Then .DeptoIngresoGravado_credito = CStr(Row.Item("DeptoIngresoGr_credito"))

                    If Not IsDBNull(Row.Item("CtaIngresoEx_cargo")) Then .CuentaIngresoExento_cargo = CStr(Row.Item("CtaIngresoEx_cargo"))
                    If Not IsDBNull(Row.Item("DeptoIngresoEx_cargo")) Then .DeptoIngresoExento_cargo = CStr(Row.Item("DeptoIngresoEx_cargo"))
                    If Not IsDBNull(Row.Item("CtaIngresoEx_credito")) Then .CuentaIngresoExento_credito = CStr(Row.Item("CtaIngresoEx_credito"))
                    If Not IsDBNull(Row.Item("DeptoIngresoEx_credito")) Then .DeptoIngresoExento_credito = CStr(Row.Item("DeptoIngresoEx_credito"))

                    If Not IsDBNull(Row.Item("CtaDescPlazaGr_cargo")) Then .CuentaDescuentoPlazaGravado_cargo = CStr(Row.Item("CtaDescPlazaGr_cargo"))
                    If Not IsDBNull(Row.Item("DeptoDescPlazaGr_cargo")) Then .DeptoDescuentoPlazaGravado_cargo = CStr(Row.Item("DeptoDescPlazaGr_cargo"))
                    If Not IsDBNull(Row.Item("CtaDescPlazaGr_credito")) Then .CuentaDescuentoPlazaGravado_credito = CStr(Row.Item("CtaDescPlazaGr_credito"))
                    If Not IsDBNull(Row.Item("DeptoDescPlazaGr_credito")) Then .DeptoDescuentoPlazaGravado_credito = CStr(Row.Item("DeptoDescPlazaGr_credito"))

                    If Not IsDBNull(Row.Item("CtaDescPlazaEx_cargo")) Then .CuentaDescuentoPlazaExento_cargo = CStr(Row.Item("CtaDescPlazaEx_cargo"))
                    If Not IsDBNull(Row.Item("DeptoDescPlazaEx_cargo")) Then .DeptoDescuentoPlazaExento_cargo = CStr(Row.Item("DeptoDescPlazaEx_cargo"))
                    If Not IsDBNull(Row.Item("CtaDescPlazaEx_credito")) Then .CuentaDescuentoPlazaExento_credito = CStr(Row.Item("CtaDescPlazaEx_credito"))
                    If Not IsDBNull(Row.Item("DeptoDescPlazaEx_credito")) Then .DeptoDescuentoPlazaExento_credito = CStr(Row.Item("DeptoDescPlazaEx_credito"))

                    If Not IsDBNull(Row.Item("CtaDescSucGr_cargo")) Then .CuentaDescuentoSucursalGravado_cargo = CStr(Row.Item("CtaDescSucGr_cargo"))
                    If Not IsDBNull(Row.Item("DeptoDescSucGr_cargo")) Then .DeptoDescuentoSucursalGravado_cargo = CStr(Row.Item("DeptoDescSucGr_cargo"))
                    If Not IsDBNull(Row.Item("CtaDescSucGr_credito")) Then .CuentaDescuentoSucursalGravado_credito = CStr(Row.Item("CtaDescSucGr_credito"))
                    If Not IsDBNull(Row.Item("DeptoDescSucGr_credito")) Then .DeptoDescuentoSucursalGravado_credito = CStr(Row.Item("DeptoDescSucGr_credito"))

                    If Not IsDBNull(Row.Item("CtaDescSucEx_cargo")) Then .CuentaDescuentoSucursalExento_cargo = CStr(Row.Item("CtaDescSucEx_cargo"))
                    If Not IsDBNull(Row.Item("DeptoDescSucEx_cargo")) Then .DeptoDescuentoSucursalExento_cargo = CStr(Row.Item("DeptoDescSucEx_cargo"))
                    If Not IsDBNull(Row.Item("CtaDescSucEx_credito")) Then .CuentaDescuentoSucursalExento_credito = CStr(Row.Item("CtaDescSucEx_credito"))
                    If Not IsDBNull(Row.Item("DeptoDescSucEx_credito")) Then .DeptoDescuentoSucursalExento_credito = CStr(Row.Item("DeptoDescSucEx_credito"))

                    If Not IsDBNull(Row.Item("CtaDescForaneoGr_cargo")) Then .CuentaDescuentoForaneoGravado_cargo = CStr(Row.Item("CtaDescForaneoGr_cargo"))
                    If Not IsDBNull(Row.Item("DeptoDescForaneoGr_cargo")) Then .DeptoDescuentoForaneoGravado_cargo = CStr(Row.Item("DeptoDescForaneoGr_cargo"))
                    If Not IsDBNull(Row.Item("CtaDescForaneoGr_credito")) Then .CuentaDescuentoForaneoGravado_credito = CStr(Row.Item("CtaDescForaneoGr_credito"))
                    If Not IsDBNull(Row.Item("DeptoDescForaneoGr_credito")) Then .DeptoDescuentoForaneoGravado_credito = CStr(Row.Item("DeptoDescForaneoGr_credito"))

                    If Not IsDBNull(Row.Item("CtaDescForaneoEx_cargo")) Then .CuentaDescuentoForaneoExento_cargo = CStr(Row.Item("CtaDescForaneoEx_cargo"))
                    If Not IsDBNull(Row.Item("DeptoDescForaneoEx_cargo")) Then .DeptoDescuentoForaneoExento_cargo = CStr(Row.Item("DeptoDescForaneoEx_cargo"))
                    If Not IsDBNull(Row.Item("CtaDescForaneoEx_credito")) Then .CuentaDescuentoForaneoExento_credito = CStr(Row.Item("CtaDescForaneoEx_credito"))
                    If Not IsDBNull(Row.Item("DeptoDescForaneoEx_credito")) Then .DeptoDescuentoForaneoExento_credito = CStr(Row.Item("DeptoDescForaneoEx_credito"))

                    ' The IEPS and IVA sets follow the same four-column cargo and credito pattern,
                    ' with no taxed or exempt split.
                    If Not IsDBNull(Row.Item("CtaIEPS_cargo")) Then .CuentaIEPS_cargo = CStr(Row.Item("CtaIEPS_cargo"))
                    If Not IsDBNull(Row.Item("DeptoIEPS_cargo")) Then .DeptoIEPS_cargo = CStr(Row.Item("DeptoIEPS_cargo"))
                    If Not IsDBNull(Row.Item("CtaIEPS_credito")) Then .CuentaIEPS_credito = CStr(Row.Item("CtaIEPS_credito"))
                    If Not IsDBNull(Row.Item("DeptoIEPS_credito")) Then .DeptoIEPS_credito = CStr(Row.Item("DeptoIEPS_credito"))

                    If Not IsDBNull(Row.Item("CtaIVA_cargo")) Then .CuentaIVA_cargo = CStr(Row.Item("CtaIVA_cargo"))
                    If Not IsDBNull(Row.Item("DeptoIVA_cargo")) Then .DeptoIVA_cargo = CStr(Row.Item("DeptoIVA_cargo"))
                    If Not IsDBNull(Row.Item("CtaIVA_credito")) Then .CuentaIVA_credito = CStr(Row.Item("CtaIVA_credito"))
                    If Not IsDBNull(Row.Item("DeptoIVA_credito")) Then .DeptoIVA_credito = CStr(Row.Item("DeptoIVA_credito"))

                End With

                ' The Return sits inside the Try, so any failure while mapping still goes through
                ' the Catch below.
                Return Result

            Else
                ' Both public overloads pass only an existing DT.Rows(0), so they never send
                ' Nothing here. Only a direct call with Nothing reaches this branch.
                Throw New System.Exception("No recibí el parámetro correctamente.")
            End If
        Catch ex As System.Exception
            Dim Message As String = String.Format("CLS_ConfiguracionPolizaEspecialDAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New System.Exception(Message)
        End Try

    End Function


End Class
End Namespace
