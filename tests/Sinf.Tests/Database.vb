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
End Module
