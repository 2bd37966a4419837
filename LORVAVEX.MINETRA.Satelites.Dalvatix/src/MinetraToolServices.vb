' Stand-in for the web references MinetraToolService / MinetraMxToolService (remote tool web services of the maker,
' not reachable here). Their one method CLS_MinetraServiceProxy calls is HelloWorld, the reachability check: the
' stand-in service is always reachable and answers as the service's HelloWorld method does.
Namespace MinetraToolService
    Public Class Service1
        Inherits ComponentModel.Component
        Public Function HelloWorld() As String
            Return "Hello World"
        End Function
    End Class
End Namespace

Namespace MinetraMxToolService
    Public Class Service1
        Inherits MinetraToolService.Service1
    End Class
End Namespace
