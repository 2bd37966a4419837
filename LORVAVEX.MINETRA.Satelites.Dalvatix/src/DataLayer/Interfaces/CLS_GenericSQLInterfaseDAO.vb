' Loads the complement data of a generic operation. It looks up the used-vehicle complement and
' the CCE complement by the operation's Id, using this DAO's own ConnectionString for both
' lookups. If the operation has no Complemento holder yet, it creates one first.
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Taxes
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.EntityObjects.Interfaces
Namespace DataLayer.Interfaces

    Partial Public Class CLS_GenericSQLInterfaseDAO

        Private Function GetGenericSQLOperationComplementos(SQLOperation As CLS_InterfaseGenericOperationInfo) As Integer

            Try

                Dim COMPLEMENToS_LOa As Integer = 0

                If SQLOperation IsNot Nothing Then


                    Dim mvehiculoDAO As New DataLayer.Complementos.CLS_VehiculosUsadosDAO With {.ConnectionString = ConnectionString}
                    Dim mcomercioexteriorDAO As New DataLayer.Complementos.CLS_ComercioExteriorDAO With {.ConnectionString = ConnectionString}

                    ' The holder must exist before the two assignments below, because both write
                    ' into it.
                    If SQLOperation.Complemento Is Nothing Then SQLOperation.Complemento = New CLS_ComplementoInfo
                    SQLOperation.Complemento.VehiculoUsado = mvehiculoDAO.GetComplementoByGenericId(SQLOperation.Id)
                    SQLOperation.Complemento.CCE = mcomercioexteriorDAO.GetComplementoByGenericId(SQLOperation.Id)

                End If

                ' The result is 1 both when complements were loaded and when the operation was
                ' Nothing, so callers cannot use it to tell the two cases apart.
                COMPLEMENToS_LOa = 1

                Return COMPLEMENToS_LOa

            Catch ex As Exception

                Throw ex

            End Try

        End Function


    End Class

End Namespace
