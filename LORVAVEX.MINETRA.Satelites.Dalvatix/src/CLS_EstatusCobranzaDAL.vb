Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Public Class CLS_EstatusCobranzaDAL 'clase que maneja las consultas a la base de datos

#Region "Variables"

    Public Const m_BookNamePrefix As String = "Estatus Cobranza"
    Private Const CobranzaHelp As String = "AYUDA-Estatus cobranza"

    Private m_ConnectionString As String

#End Region

#Region "Propiedades"

    Public Property ConnectionString As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal value As String)
            m_ConnectionString = value
        End Set
    End Property

#End Region

#Region "Metodos y Funciones"

    Public Sub New()

        If [GLOBAL].CONFIG IsNot Nothing Then
            If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                m_ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
            End If
        End If

    End Sub

#Region "Metodos y Funciones tipo CRUD"

    ' Funcion que agrega en Base a un Objeto Previamente Cargado del tipo y retorna el Numero de Registro Insertado mayor que cero
    Public Function Insert(EstatusCobranzaInfo As CLS_EstatusCobranzaInfo) As Integer
        Try
            Dim Fields As New List(Of CLS_FieldValues)

            With EstatusCobranzaInfo
                Fields.Add(New CLS_FieldValues("Name", .Name, Nothing))
                Fields.Add(New CLS_FieldValues("Description", .Description, Nothing))
            End With

            Return DataLayer.Functions.InsertinBook(m_BookNamePrefix, Fields, Nothing)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ' Funcion que Actualiza en Base a un Objeto Previamente Cargado del tipo  y retorna el Numero de Registro Actualizado mayor que cero
    Public Function Update(EstatusCobranzaInfo As CLS_EstatusCobranzaInfo) As Integer
        Try
            Dim Fields As New List(Of CLS_FieldValues)

            With EstatusCobranzaInfo
                Fields.Add(New CLS_FieldValues("Name", .Name, Nothing))
                Fields.Add(New CLS_FieldValues("Description", .Description, Nothing))
            End With

            Return DataLayer.Functions.UpdateinBook(m_BookNamePrefix, Fields, Nothing, EstatusCobranzaInfo.Id)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Con esta funcion se tranforma un renglon de una tabla a un objeto EstatusCobranzaInfo sin consulta ingeccion de SQL  entrada Filas de Valores
    Public Function GetentityObject(Row As DataRow) As CLS_EstatusCobranzaInfo
        If Row IsNot Nothing Then
            Try
                Dim EstatusCobranzaInfo As New CLS_EstatusCobranzaInfo
                With EstatusCobranzaInfo
                    If Not IsDBNull(Row.Item("Description")) Then .Description = CStr(Row.Item("Description"))
                    If Not IsDBNull(Row.Item("Name")) Then .Name = CStr(Row.Item("Name"))
                    If Not IsDBNull(Row.Item("Num_Doc")) Then .Id = CInt(Row.Item("Num_Doc"))
                End With
                Return EstatusCobranzaInfo
            Catch ex As Exception

            End Try
        End If
        Return Nothing
    End Function

    'Con esta funcion obtienen todos los EstatusCobranzaInfo Existenes en la tabla Finalmente Retorna la lista de Objetos EstatusCobranza Cargados
    Public Function GetentityObject() As List(Of CLS_EstatusCobranzaInfo)
        Try

            Dim MAESTRA As New CLS_MAESTRA
            Dim TableTabEstInfo = MAESTRA.GetHeaderTableName(m_BookNamePrefix)
            Dim entityList As New List(Of CLS_EstatusCobranzaInfo)

            Dim SelectCommand = String.Format("Select * from {0} where num_doc > 0;", TableTabEstInfo)

            For Each dataRowEntityObject As DataRow In SqlHelper.ExecuteDatatable(SelectCommand, ConnectionString).Rows
                entityList.Add(Me.GetentityObject(dataRowEntityObject))
            Next

            Return entityList

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ' Funcion utilizada para Validar que exista la ayuda del catalogo necesaria para el modulo
    ' si no Existe crear ESTA AYUDA
    Public Function VerifyEstatusCobranzaHelp() As Integer
        Try

            Dim cb_BLOQ = New CLS_Conf_Bloq With {.ConnectionString = Me.ConnectionString}
            Dim EstatusCobranzaId As Integer = cb_BLOQ.GetBookId(m_BookNamePrefix)

            If EstatusCobranzaId > 0 Then

                Dim oTabEst = New CLS_TAB_EST()
                Dim oTabEstInfo = New CLS_TabEstInfo
                oTabEstInfo.Description = CobranzaHelp

                Dim lista As List(Of CLS_TabEstInfo) = oTabEst.FindBy(oTabEstInfo)
                If lista IsNot Nothing Then

                    If lista.Count > 0 Then 'Si Existe La Ayuda
                        Return lista.Item(0).Id
                    End If

                End If
                ' Si no  Existe La ayuda insertamos 
                Dim entityData As New CLS_MAESTRA

                With oTabEstInfo
                    .Field1 = "Name"
                    .Field2 = "Description"
                    .Code = "AF4-" & EstatusCobranzaId
                    .Header1 = "Nombre"
                    .Header2 = "Descripcion"
                    .TableName = entityData.GetHeaderTableName(m_BookNamePrefix)
                End With

                Return oTabEst.Insert(oTabEstInfo)
            Else
                ' el catalogo no existe ... 
            End If


        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Funcion utilizada para Verificar si ya estan Cargados los Valores que se Requieren para el modulo
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InstallDefaultValues() As Boolean
        Try
            Dim EstatusCobranzaInfoList = GetentityObject()
            If EstatusCobranzaInfoList Is Nothing Or EstatusCobranzaInfoList.Count <= 0 Then

                EstatusCobranzaInfoList = New List(Of CLS_EstatusCobranzaInfo)

                Dim oEstatusCobranzaInfo As New CLS_EstatusCobranzaInfo
                With oEstatusCobranzaInfo
                    .Name = "En curso"
                    .Description = "La operacion esta siendo procesada."
                End With
                EstatusCobranzaInfoList.Add(oEstatusCobranzaInfo)

                oEstatusCobranzaInfo = New CLS_EstatusCobranzaInfo
                With oEstatusCobranzaInfo
                    .Name = "Pendiente"
                    .Description = "La operacion esta pendeinte."
                End With
                EstatusCobranzaInfoList.Add(oEstatusCobranzaInfo)

                oEstatusCobranzaInfo = New CLS_EstatusCobranzaInfo
                With oEstatusCobranzaInfo
                    .Name = "Terminada"
                    .Description = "La operacion ha sido terminada."
                End With
                EstatusCobranzaInfoList.Add(oEstatusCobranzaInfo)

                For Each oelem In EstatusCobranzaInfoList
                    Insert(oelem)
                Next

            End If

            Return True

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#End Region

End Class
