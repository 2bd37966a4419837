Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.Classes

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Signs the tests in as the program does at its start: settings from lorvavex.sys (the SQL Server
''' stand-in that tests/run.sh starts) and the user ADMIN of the shipped schema.</summary>
Public Module Database
    Public Sub SignIn()
        If [GLOBAL].gUsuario IsNot Nothing Then Return
        [GLOBAL].CONFIG = New CLS_Config99("Lorvavex", AppDomain.CurrentDomain.BaseDirectory)
        [GLOBAL].CONFIG.Read()
        [GLOBAL].gUsuario = CLS_USUARIO.GetUsuaurioByLogin_("ADMIN")
    End Sub

    Public Function Cs() As String
        Return [GLOBAL].CONFIG.SystemConnectionString
    End Function

    Public Function Scalar(sql As String) As Object
        Return DataAccess.SqlHelper.ExecuteScalar(sql, Cs())
    End Function

    ''' <summary>The rows of the query, each as its values joined by ":" (numbers as 0.##).</summary>
    Public Function Tabla(sql As String) As String()
        Return DataAccess.SqlHelper.ExecuteDatatable(sql, Cs()).Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", r.ItemArray.Select(Function(v) If(TypeOf v Is Double, CDbl(v).ToString("0.##"), v.ToString())))).ToArray()
    End Function

    ''' <summary>Writes a document into the book from name/value pairs, as the program's screens do; returns its num_doc.</summary>
    Public Function Insert(book As String, ParamArray values As Object()) As Integer
        Dim f As New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)
        For i = 0 To values.Length - 1 Step 2
            f.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(CStr(values(i)), values(i + 1)))
        Next
        Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(book, f, Nothing, Cs())
    End Function

    ''' <summary>A new asset account (TipoCuenta 1) whose key starts with the prefix.</summary>
    Public Function Cuenta(prefijo As String) As String
        Dim c = prefijo & "-" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Insert("eCuentaContable", "CveCtaContable", c, "Descripcion", "Cuenta " & c, "NivelSum", 8, "TipoCuenta", "1")
        Return c
    End Function
End Module
