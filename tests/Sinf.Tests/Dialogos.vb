Imports System.Reflection
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.Sinf.Classes

''' <summary>Answers the modal windows on this thread: a message box gets Yes (OK when it has one button) and its
''' text is kept; another window is handed once to AlAbrir (after this tick, so that the message boxes it brings up
''' are answered too) and closed when it is still open.</summary>
Friend NotInheritable Class Dialogos
    Implements IDisposable
    Public ReadOnly Mensajes As New List(Of String)
    Public AlAbrir As Action(Of Form) = Sub(f)
                                        End Sub
    Private ReadOnly Reloj As New Timer With {.Interval = 100}
    Private ReadOnly Vistos As New HashSet(Of Form)

    Public Sub New()
        AddHandler Reloj.Tick, AddressOf Atiende
        Reloj.Start()
    End Sub

    Private Sub Atiende(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso x.Modal).ToList()
            If Not Vistos.Add(f) Then Continue For
            Dim texto = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If texto IsNot Nothing Then
                Mensajes.Add(CStr(texto.GetValue(f)))
                Dim botones = DirectCast(f.GetType().GetField("buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), Button())
                f.DialogResult = If(botones.Count(Function(b) b IsNot Nothing) = 1, DialogResult.OK, DialogResult.Yes)
            Else
                f.BeginInvoke(Sub()
                                  AlAbrir(f)
                                  If Not f.IsDisposed Then f.Close()
                              End Sub)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Reloj.Dispose()
    End Sub

    ''' <summary>Starts the option as the main window does (CLS_MenuOption.PerformOption) and returns the messages it showed.</summary>
    Public Shared Function Ejecuta(clave As String, alAbrir As Action(Of Form), ParamArray parametros() As String) As List(Of String)
        Using d As New Dialogos
            If alAbrir IsNot Nothing Then d.AlAbrir = alAbrir
            Dim o As New CLS_MenuOption(clave)
            o.ParameterList.AddRange(parametros)
            o.PerformOption()
            Return d.Mensajes
        End Using
    End Function
End Class

''' <summary>What the tests read of a screen: its (designer) members by name, and all its controls.</summary>
Friend Module Pantallas
    Public Function Miembro(o As Object, nombre As String) As Object
        Return o.GetType().GetProperty(nombre, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(o)
    End Function

    ''' <summary>The screen's private field of that name (declared on its class or a base class).</summary>
    Public Function Campo(f As Object, nombre As String) As Object
        Dim t = f.GetType()
        While t.GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance) Is Nothing
            t = t.BaseType
        End While
        Return t.GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
    End Function

    ''' <summary>Clicks the screen's button of that text.</summary>
    Public Sub Pulsa(f As Form, boton As String)
        Controles(f).OfType(Of Button)().First(Function(b) b.Text = boton).PerformClick()
    End Sub

    Public Function Controles(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(Controles(x)))
    End Function
End Module
