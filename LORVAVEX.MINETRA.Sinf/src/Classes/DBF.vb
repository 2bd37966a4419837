' Reads the dBase (.dbf) tables of SINF for DOS that frmImportaSINF imports.
Imports System.IO
Imports System.Text

''' <summary>
''' Loads one dBase table into a DataTable by parsing the file's bytes directly. The header gives
''' the record count, the header length and the record length, and the 32-byte field descriptors
''' become typed columns. Each fixed-width record is then sliced into a row, field by field.
''' DBFConnectionString returns its path unchanged, and ExecuteDataTable accepts either a folder or
''' the file itself.
''' </summary>
Public Module DBF
    ''' <summary>The folder (or .dbf file) that holds the tables.</summary>
    Public Function DBFConnectionString(ByVal path As String) As String
        Return path
    End Function

    ''' <summary>Runs "select * from TABLE": all rows of TABLE.dbf, or rows filaInicial..filaFinal (1-based) when filaFinal > 0.</summary>
    Public Function ExecuteDataTable(ByVal connection As String, ByVal sql As String, ByVal filaInicial As Integer, ByVal filaFinal As Integer) As DataTable
        ' The table name is whatever follows the last " from ", so "select * from CLIENTES;" gives
        ' CLIENTES.
        Dim tabla = sql.Substring(sql.ToLower.LastIndexOf(" from ") + 6).Trim.Trim(";"c)
        Dim archivo = connection
        If Directory.Exists(connection) Then
            archivo = Path.Combine(connection, tabla)
            ' When the name without an extension is not found, it falls back to the .dbf
            ' extension, so a folder with CLIENTES becomes folder\CLIENTES.dbf.
            If Not File.Exists(archivo) Then archivo = Path.ChangeExtension(archivo, ".dbf")
        End If
        Dim b = File.ReadAllBytes(archivo)
        Dim enc = Encoding.GetEncoding(28591)
        Dim registros = BitConverter.ToInt32(b, 4), inicio = BitConverter.ToInt16(b, 8), largo = BitConverter.ToInt16(b, 10)
        Dim dt As New DataTable(Path.GetFileNameWithoutExtension(archivo))
        Dim campos As New List(Of Tuple(Of Char, Integer, Integer))
        Dim p = 32
        ' Descriptors are read until the 0x0D terminator or the end of the header; N and F map to
        ' Decimal, D to Date, L to Boolean and anything else to String.
        While p + 32 <= inicio AndAlso b(p) <> &HD
            Dim nombre = enc.GetString(b, p, 11).TrimEnd(ChrW(0), " "c)
            Dim tipo = ChrW(b(p + 11))
            campos.Add(Tuple.Create(tipo, CInt(b(p + 16)), CInt(b(p + 17))))
            dt.Columns.Add(nombre, If(tipo = "N"c OrElse tipo = "F"c, GetType(Decimal), If(tipo = "D"c, GetType(Date), If(tipo = "L"c, GetType(Boolean), GetType(String)))))
            p += 32
        End While
        For i = 0 To registros - 1
            ' Deleted records still count toward the row numbers, because this range check runs
            ' before the deletion flag is read; a range of 2 to 3 keeps the second and third
            ' stored records.
            If filaFinal > 0 AndAlso (i + 1 < filaInicial OrElse i + 1 > filaFinal) Then Continue For
            Dim r = inicio + i * largo
            If r + largo > b.Length Then Exit For
            If b(r) = AscW("*"c) Then Continue For
            Dim fila = dt.NewRow()
            Dim q = r + 1
            For c = 0 To campos.Count - 1
                Dim v = enc.GetString(b, q, campos(c).Item2).Trim
                q += campos(c).Item2
                ' Blank fields stay DBNull, and because q has already moved past the field, the
                ' later fields keep their offsets.
                If v = "" Then Continue For
                Select Case campos(c).Item1
                    Case "N"c, "F"c
                        Dim d As Decimal
                        If Decimal.TryParse(v, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then fila(c) = d
                    Case "D"c
                        Dim d As Date
                        If Date.TryParseExact(v, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then fila(c) = d
                    Case "L"c
                        fila(c) = "TtYy".Contains(v(0))
                    Case Else
                        fila(c) = v
                End Select
            Next
            dt.Rows.Add(fila)
        Next
        Return dt
    End Function
End Module
