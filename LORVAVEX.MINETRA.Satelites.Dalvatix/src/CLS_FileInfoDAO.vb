' Keeps one row per processed file set in dbFilesProcessed: the main file name, the header, detail
' and CCE file names, the processed and error flags, the operation and comprobante IDs, the date
' and the folio. Insert creates the row and writes its identity back onto the object. Update and
' UpdateStatusProcessed then find that row by its ID, and GetFileInfoByName loads it by file name.
' GetFilesToProcesses lists the rows that have neither flag set. Each method opens and closes its
' own connection from CONFIG.SystemConnectionString, so no connection is shared between calls.
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.eFacturasCore.METADATA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Public Class CLS_FileInfoDAO
    Public Function Insert(ByVal FilesInfo As CLS_FileInfo) As Integer
        Try
            Dim l_id As Integer
            Dim l_sql As String = "insert into dbFilesProcessed(fileName,fileNameEnc,fileNameDet,fileNameCCE,isProcessed,ID_Operation,ID_Comprobante,Error,fecha)"
            l_sql = l_sql & "values(@FileName,@FileNameEnc,@FileNameDet,@FileNameCCE,@IsProcessed,@OperationID,@ComprobanteID,@Error,@Fecha);"
            l_sql = l_sql & " select @@IDENTITY"
            Using cnn As New SqlConnection(CONFIG.SystemConnectionString)
                Using cmd As New SqlCommand(l_sql, cnn)
                    cmd.Parameters.AddWithValue("@FileName", If(FilesInfo.FileName, String.Empty))
                    cmd.Parameters.AddWithValue("@FileNameEnc", If(FilesInfo.FileEncabezado, String.Empty))
                    cmd.Parameters.AddWithValue("@FileNameDet", If(FilesInfo.FileDetalle, String.Empty))
                    cmd.Parameters.AddWithValue("@FileNameCCE", If(FilesInfo.FileCCE, String.Empty))
                    cmd.Parameters.AddWithValue("@IsProcessed", IIf(FilesInfo.IsProcessed, 1, 0))
                    cmd.Parameters.AddWithValue("@OperationID", FilesInfo.OperationID)
                    cmd.Parameters.AddWithValue("@ComprobanteID", FilesInfo.ComprobanteID)
                    cmd.Parameters.AddWithValue("@Error", IIf(FilesInfo.IsError, 1, 0))
                    ' The date goes as a yyyyMMdd string, so any time of day is dropped. SQL
                    ' Server reads that form the same way under any date format setting.
                    cmd.Parameters.AddWithValue("@Fecha", Format(FilesInfo.Fecha, "yyyyMMdd"))
                    cnn.Open()
                    l_id = CType(cmd.ExecuteScalar(), Integer)
                    FilesInfo.ID = l_id
                    cnn.Close()
                End Using
            End Using
            Return l_id
        Catch ex As Exception
            Throw New Exception("CLS_FileInfoDAO.Insert: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every tracked column of the row whose ID is FileInfo.ID, and sets IsSaved,
    ''' IsGenerated and IsSend back to 0 on every call. Text values go through parameters, while the
    ''' flags, the IDs and FolioNumber are written into the SQL text. It returns the ExecuteNonQuery
    ''' count, which is 0 when no row has that ID.
    ''' </summary>
    Public Function Update(ByVal FileInfo As CLS_FileInfo) As Integer
        Dim l_status As Integer
        Try
            Dim l_sql As String = "update dbFilesProcessed "
            l_sql &= "set FileName=@FileName,"
            l_sql &= "FileNameEnc=@FileNameEnc,"
            l_sql &= "FileNameDet=@FileNameDet,"
            l_sql &= "FileNameCCE=@FileNameCCE,"
            l_sql &= "IsProcessed=" & IIf(FileInfo.IsProcessed, 1, 0) & ","
            l_sql &= "ID_OPERATION=" & FileInfo.OperationID.ToString & ","
            l_sql &= "ID_COMPROBANTE=" & FileInfo.ComprobanteID.ToString & ","
            l_sql &= "Error=" & IIf(FileInfo.IsError, 1, 0) & ","
            l_sql &= "Fecha=@Fecha,"
            l_sql &= "FolioSerie=@FolioSerie,"
            l_sql &= "FolioNumber=" & FileInfo.FolioNumber.ToString & " "
            l_sql &= ","
            l_sql &= "IsSaved=0,"
            l_sql &= "IsGenerated=0,"
            l_sql &= "IsSend=0 "
            ' FileInfo.ID must already hold the identity set by Insert or loaded by
            ' GetFileInfoByName; for example, ID 42 gives where (ID=42).
            l_sql &= "where (ID=" & FileInfo.ID.ToString & ")"
            Using cnn As New SqlClient.SqlConnection(CONFIG.SystemConnectionString)
                Using cmd As New SqlClient.SqlCommand(l_sql, cnn)
                    cmd.Parameters.AddWithValue("@FileName", If(FileInfo.FileName, String.Empty))
                    cmd.Parameters.AddWithValue("@FileNameEnc", If(FileInfo.FileEncabezado, String.Empty))
                    cmd.Parameters.AddWithValue("@FileNameDet", If(FileInfo.FileDetalle, String.Empty))
                    cmd.Parameters.AddWithValue("@FileNameCCE", If(FileInfo.FileCCE, String.Empty))
                    cmd.Parameters.AddWithValue("@Fecha", Format(FileInfo.Fecha, "yyyyMMdd"))
                    cmd.Parameters.AddWithValue("@FolioSerie", If(FileInfo.FolioSerie, String.Empty))
                    cnn.Open()
                    l_status = cmd.ExecuteNonQuery
                    cnn.Close()
                End Using
            End Using
            Return l_status
        Catch ex As Exception
            Throw New Exception("CLS_FileInfoDAO.Update: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Changes only isProcessed and Error on the row with FileInfo.ID. It has no Try block, so
    ''' database exceptions reach the caller unwrapped. Setting either flag to true removes the row
    ''' from the GetFilesToProcesses result.
    ''' </summary>
    Public Function UpdateStatusProcessed(ByVal FileInfo As CLS_FileInfo) As Integer
        Dim l_res As Integer
        Dim l_sql As String
        l_sql = "update dbFilesProcessed set isProcessed=" & IIf(FileInfo.IsProcessed, 1, 0) & ", Error=" & IIf(FileInfo.IsError, 1, 0) & " where ID=" & FileInfo.ID & ";"
        Using cnn As New SqlConnection(CONFIG.SystemConnectionString)
            Using cmd As New SqlCommand(l_sql, cnn)
                cnn.Open()
                l_res = cmd.ExecuteNonQuery
                cnn.Close()
            End Using
        End Using
        Return l_res   'Regresamos un 1 si el proceso modificó un registro.
    End Function

    ''' <summary>
    ''' Trims the name before matching and maps only the first matching row, returning Nothing when
    ''' no row matches. ID, flag and number columns that hold DBNull leave the object's own values
    ''' in place.
    ''' </summary>
    Public Function GetFileInfoByName(ByVal FileName As String) As CLS_FileInfo
        Dim tb As New DataTable
        Dim Sql As String
        Sql = "SELECT * FROM dbFilesProcessed WHERE fileName=@FileName"
        Using cnn As New System.Data.SqlClient.SqlConnection(CONFIG.SystemConnectionString)
            Using cmd As New System.Data.SqlClient.SqlCommand(Sql, cnn)
                cmd.Parameters.AddWithValue("@FileName", FileName.Trim)
                Using da As New System.Data.SqlClient.SqlDataAdapter(cmd)
                    cnn.Open()
                    da.Fill(tb)
                    cnn.Close()
                End Using
            End Using
        End Using

        If (tb IsNot Nothing) AndAlso (tb.Rows.Count > 0) Then
            Dim l_File As New CLS_FileInfo
            With l_File
                If Not IsDBNull(tb.Rows(0)("ID")) Then .ID = CType(tb.Rows(0)("ID"), Integer)
                ' DBNull.ToString yields an empty string, so null text columns come back as ""
                ' rather than Nothing.
                .FileName = tb.Rows(0)("fileName").ToString.Trim
                .FileEncabezado = tb.Rows(0)("fileNameEnc").ToString.Trim
                .FileDetalle = tb.Rows(0)("fileNameDet").ToString.Trim
                .FileCCE = tb.Rows(0)("fileNameCCE").ToString.Trim
                If Not IsDBNull(tb.Rows(0)("isProcessed")) Then .IsProcessed = CType(tb.Rows(0)("isProcessed"), Boolean)
                If Not IsDBNull(tb.Rows(0)("ID_Operation")) Then .OperationID = CType(tb.Rows(0)("ID_Operation"), Integer)
                If Not IsDBNull(tb.Rows(0)("ID_Comprobante")) Then .ComprobanteID = CType(tb.Rows(0)("ID_Comprobante"), Integer)
                If Not IsDBNull(tb.Rows(0)("FolioNumber")) Then .FolioNumber = CType(tb.Rows(0)("FolioNumber"), Integer)
                .FolioSerie = tb.Rows(0)("FolioSerie").ToString.Trim
                .IsError = CType(tb.Rows(0)("error"), Boolean)
            End With
            Return l_File
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns an empty table, not Nothing, when no row is pending. A row with NULL in either
    ''' column is also left out, because a comparison with NULL is never true in SQL. A pending row
    ''' therefore needs both columns set to a value other than 1.
    ''' </summary>
    Public Function GetFilesToProcesses() As DataTable
        Dim tb As New DataTable
        Dim Sql As String
        Sql = "select * from dbFilesProcessed where (isProcessed<>1)and(error<>1)"
        Using cnn As New System.Data.SqlClient.SqlConnection(CONFIG.SystemConnectionString)
            Using cmd As New System.Data.SqlClient.SqlCommand(Sql, cnn)
                Using da As New System.Data.SqlClient.SqlDataAdapter(cmd)
                    cnn.Open()
                    da.Fill(tb)
                    cnn.Close()
                End Using
            End Using
        End Using
        Return tb
    End Function

End Class
