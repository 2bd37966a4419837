' Stand-in for the missing LORVAVEX.PROCNASA framework: the program-wide state (settings, signed-in user).
' GLOBAL is a module (type LORVAVEX.PROCNASA.GLOBAL): VB callers assign [GLOBAL].CONFIG, import it
' (Imports LORVAVEX.PROCNASA.[GLOBAL]) and C# reads LORVAVEX.PROCNASA.GLOBAL.CONFIG (or `using static`).
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.Classes

Namespace LORVAVEX.PROCNASA
    Public Module [GLOBAL]
        Public CONFIG As CLS_Config99
        Public gUsuario As CLS_USUARIO
        Public SateliteProductName As String = ""
        Public SateliteProductVersion As String = ""
        Public CONFIG_CORP As CLS_ConfigCorp
    End Module
End Namespace

''' <summary>In the global namespace: serves VB callers that write `GLOBAL.CONFIG` (VB reads it as Global.CONFIG) and
''' files that `Imports LORVAVEX.PROCNASA.GLOBAL.CONFIG` and then read SystemConnectionString unqualified.</summary>
Public Module GlobalShortcuts
    Public Property CONFIG As CLS_Config99
        Get
            Return LORVAVEX.PROCNASA.GLOBAL.CONFIG
        End Get
        Set(value As CLS_Config99)
            LORVAVEX.PROCNASA.GLOBAL.CONFIG = value
        End Set
    End Property

    Public ReadOnly Property SystemConnectionString As String
        Get
            Return LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
        End Get
    End Property
End Module
