' Stand-in for the missing framework: LORVAVEX.EVRERA is the older name of the LORVAVEX.PROCNASA API.
' Each type here hands on to its PROCNASA counterpart (the state of GLOBAL is shared).

Namespace LORVAVEX.EVRERA.GLOBAL
    ''' <summary>
    ''' Both properties forward to PROCNASA.GLOBAL with no field of their own, so a value set
    ''' through either namespace is seen through the other.
    ''' </summary>
    Public Module EvreraGlobal
        Public Property CONFIG As PROCNASA.BusinessLayer.CLS_Config99
            Get
                Return PROCNASA.GLOBAL.CONFIG
            End Get
            Set(value As PROCNASA.BusinessLayer.CLS_Config99)
                PROCNASA.GLOBAL.CONFIG = value
            End Set
        End Property

        Public Property CONFIG_CORP As PROCNASA.BusinessLayer.CLS_ConfigCorp
            Get
                Return PROCNASA.GLOBAL.CONFIG_CORP
            End Get
            Set(value As PROCNASA.BusinessLayer.CLS_ConfigCorp)
                PROCNASA.GLOBAL.CONFIG_CORP = value
            End Set
        End Property
    End Module

    ''' <summary>The signed-in user (PROCNASA's GLOBAL.gUsuario); a class so that C# can read it after `using LORVAVEX.EVRERA.GLOBAL;`.</summary>
    Public NotInheritable Class gUsuario
        ''' <summary>
        ''' The private constructor keeps the class from being instantiated; it holds only Shared
        ''' members.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Login As String
            Get
                ' The value is read anew on each access, so it follows whichever user
                ' PROCNASA.GLOBAL holds at that moment.
                Return PROCNASA.GLOBAL.gUsuario.Login
            End Get
        End Property

        Public Shared ReadOnly Property Iniciales As String
            Get
                Return PROCNASA.GLOBAL.gUsuario.Iniciales
            End Get
        End Property
    End Class
End Namespace

Namespace LORVAVEX.EVRERA.DataAccess
    ''' <summary>
    ''' The empty subclasses expose every inherited Shared member under the EVRERA name, and those
    ''' members run the PROCNASA code.
    ''' </summary>
    Public Class SqlHelper
        Inherits PROCNASA.DataAccess.SqlHelper
    End Class
End Namespace

Namespace LORVAVEX.EVRERA.BusinessLayer
    Public Class CLS_Encryption
        Inherits PROCNASA.BusinessLayer.CLS_Encryption
    End Class

    Public Class CLS_FileAccess
        Inherits PROCNASA.BusinessLayer.CLS_FileAccess
    End Class

    Public Class CLS_Excel
        Inherits PROCNASA.BusinessLayer.CLS_Excel
    End Class

    Public Class CLS_DateTime
        Inherits PROCNASA.BusinessLayer.CLS_DateTime
    End Class

    Public Class CLS_ConfigCorp
        Inherits PROCNASA.BusinessLayer.CLS_ConfigCorp

        ''' <summary>
        ''' VB does not inherit constructors, so this one is redeclared to pass the name on; the
        ''' file is still read from the current directory.
        ''' </summary>
        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.EVRERA
    ''' <summary>
    ''' These static wrappers only forward to PROCNASA.Funciones, and the private constructor keeps
    ''' the class from being instantiated.
    ''' </summary>
    Public NotInheritable Class Funciones
        Private Sub New()
        End Sub

        Public Shared Function RemoveSpecialCharacters(ByVal text As String) As String
            Return PROCNASA.Funciones.RemoveSpecialCharacters(text)
        End Function

        ''' <summary>
        ''' The arguments, including the optional tail, are passed on unchanged.
        ''' </summary>
        Public Shared Function StringLimit(ByVal text As String, ByVal maxLength As Integer, Optional ByVal tail As String = Nothing) As String
            Return PROCNASA.Funciones.StringLimit(text, maxLength, tail)
        End Function
    End Class
End Namespace
