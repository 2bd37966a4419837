' Copies the embedded template resource to a new .xls file in the CXCtmp folder under
' ApplicationPath, named with a second-precision timestamp, and opens it through CLS_Excel. With
' the empty ApplicationPath default, Path.Combine yields the relative folder CXCtmp.
Imports System.IO
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace BusinessLayer
Public Class CLS_ImportaPolizaAperturaBAL

    Public ApplicationPath As String = ""

    Public Sub AbreFormatoExcelPolizaApertura()

        Try
            Dim temporalPath As String = System.IO.Path.Combine(Me.ApplicationPath, "CXCtmp")
            Dim templateName As String = String.Format("{0}_{1}.xls", "CxC_Formato", Format(Now(), "yyyyMMddHHmmss"))
            Dim templateFN As String = System.IO.Path.Combine(temporalPath, templateName)

            If Not System.IO.Directory.Exists(temporalPath) Then
                System.IO.Directory.CreateDirectory(temporalPath)
            End If

            Dim templateBytes As Byte() = My.Resources.Formato_Ejemplo_Importación_Póliza_de_Apertura
            CLS_FileAccess.WriteFile(templateFN, templateBytes)
            CLS_Excel.OpenExcelFile(templateFN)

        Catch ex As Exception
            ' Failures are logged and rethrown as a plain Exception whose message is prefixed with
            ' the class and method name.
            Dim msg As String = String.Format("CLS_ImportaPolizaAperturaBAL.AbreFormatoExcelPolizaApertura: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

    End Sub

End Class
End Namespace
