' Copies the sample workbook for importing an opening journal entry from the embedded resources
' into a CXCtmp folder under ApplicationPath and opens it in Excel. With the default empty
' ApplicationPath, the folder is relative to the process's current directory.
Namespace BusinessLayer

    Public Class CLS_ImportaPolizaAperturaBAL

        Public ApplicationPath As String = ""

        Public Sub AbreFormatoExcelPolizaApertura()
            Try
                Dim carpeta As String = IO.Path.Combine(Me.ApplicationPath, "CXCtmp")
                ' The seconds-resolution timestamp gives each call its own name, of the form
                ' CxC_Formato_ followed by 14 digits and .xls, so the workbook left open from an
                ' earlier call is not overwritten.
                Dim archivo_excel As String = String.Format("{0}_{1}.xls", "CxC_Formato", Format(Now, "yyyyMMddHHmmss"))
                Dim path_filename As String = IO.Path.Combine(carpeta, archivo_excel)

                If Not IO.Directory.Exists(carpeta) Then
                    IO.Directory.CreateDirectory(carpeta)
                End If

                Dim bytes As Byte() = My.Resources.Formato_Ejemplo_Importación_Póliza_de_Apertura
                PROCNASA.BusinessLayer.CLS_FileAccess.WriteFile(path_filename, bytes)

                PROCNASA.BusinessLayer.CLS_Excel.OpenExcelFile(path_filename)

            Catch ex As Exception
                ' Each failure is logged to the console and rethrown with the method name
                ' prefixed; the new exception carries only the message text.
                Dim msg_error As String = String.Format("CLS_ImportaPolizaAperturaBAL.AbreFormatoExcelPolizaApertura: {0}", ex.Message)
                Console.WriteLine(msg_error)
                Throw New Exception(msg_error)
            End Try
        End Sub

    End Class

End Namespace
