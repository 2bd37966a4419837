' Copies the embedded template for importing the opening journal entry out of the program
' resources into a timestamped .xls file in a CXCtmp folder under ApplicationPath, then opens that
' file in Excel. ApplicationPath must be set before the call.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.InternalBooks

''' <summary>
''' Clase de logica de negocios relacionada a importar Polizas 
''' </summary>
''' <remarks></remarks>
Public Class CLS_ImportaPolizaAperturaBAL

#Region "Class Level Properties"

    'El path de la aplicacion desde donde se llamo por primera vez el proceso
    Public ApplicationPath As String = ""

#End Region

#Region "Metodos de Descarga del Ejemplo"

    Public Sub AbreFormatoExcelPolizaApertura()
        Try

            Dim fileTmpFolder As String = IO.Path.Combine(ApplicationPath, "CXCtmp")
            ' The name carries a timestamp down to the second, for example CxC_Formato_ followed
            ' by 14 digits and .xls, so calls made in different seconds write separate files.
            Dim fileTmpName As String = String.Format("{0}_{1}.xls", "CxC_Formato", Format(Now, "yyyyMMddHHmmss"))
            Dim fileTmpPath As String = IO.Path.Combine(fileTmpFolder, fileTmpName)

            If Not IO.Directory.Exists(fileTmpFolder) Then
                IO.Directory.CreateDirectory(fileTmpFolder)
            End If

            Dim file As Byte() = My.Resources.Formato_Ejemplo_Importación_Póliza_de_Apertura
            PROCNASA.BusinessLayer.CLS_FileAccess.WriteFile(fileTmpPath, file)

            PROCNASA.BusinessLayer.CLS_Excel.OpenExcelFile(fileTmpPath)

        Catch ex As Exception
            ' Any failure is written to the console and thrown again with the class and method
            ' name in front of the message.
            Dim message As String = String.Format("CLS_ImportaPolizaAperturaBAL.AbreFormatoExcelPolizaApertura: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Sub

#End Region

End Class
