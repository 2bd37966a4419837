' Probes two Minetra tool web services in a fixed order, first MinetraToolService and then
' MinetraMxToolService. A client is created and disposed for each attempt, and any exception is
' swallowed, so a failing endpoint just moves on to the next. MinetraToolServiceActive records
' which service answered in ActiveService.
Imports LORVAVEX.MinetraLogic

Namespace BusinessLayer
    Public Class CLS_MinetraServiceProxy


        ''' <summary>
        ''' In the probes below, Minetra_Com_Mx stands for MinetraToolService and Minetra_Mx for
        ''' MinetraMxToolService; Ninguno is the default value 0.
        ''' </summary>
        Public Enum eActiveService
            Ninguno
            Minetra_Com_Mx
            Minetra_Mx
        End Enum

        Private m_ActiveService As eActiveService

        Public Property ActiveService As eActiveService
            Get
                Return m_ActiveService
            End Get
            Set(value As eActiveService)
                m_ActiveService = value
            End Set
        End Property


        ''' <summary>
        ''' The first service's reply is returned even when it is empty. The second service is tried
        ''' only when the first throws, and "" comes back when both throw.
        ''' </summary>
        Public Function HelloWorld() As String

            Dim lstrHello As String = ""

            Try
                Using lcsMinetraToolService As New MinetraToolService.Service1
                    With lcsMinetraToolService
                        lstrHello = .HelloWorld()
                        Return lstrHello
                    End With
                End Using
            Catch ex As Exception
            End Try

            Try
                Using lcsService As New MinetraMxToolService.Service1
                    With lcsService
                        lstrHello = .HelloWorld()
                        Return lstrHello
                    End With
                End Using
            Catch ex As Exception
            End Try

            Return lstrHello

        End Function

        ''' <summary>
        ''' A service counts as active only if HelloWorld returns a non-empty string. If neither
        ''' does, ActiveService is left unchanged and the function returns the enum's default,
        ''' Ninguno.
        ''' </summary>
        Public Function MinetraToolServiceActive() As eActiveService
            Try
                Using lcsMinetraToolService As New MinetraToolService.Service1
                    With lcsMinetraToolService
                        Dim lstrHello As String = .HelloWorld()
                        If Not String.IsNullOrEmpty(lstrHello) Then
                            ActiveService = eActiveService.Minetra_Com_Mx
                            Return ActiveService
                        End If
                    End With
                End Using
            Catch ex As Exception
            End Try

            Try
                Using lcsService As New MinetraMxToolService.Service1
                    With lcsService
                        Dim lstrHello As String = .HelloWorld()
                        If Not String.IsNullOrEmpty(lstrHello) Then
                            ActiveService = eActiveService.Minetra_Mx
                            Return ActiveService
                        End If
                    End With
                End Using
            Catch ex As Exception
            End Try
        End Function

    End Class
End Namespace
