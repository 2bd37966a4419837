' Example of what the outside menu program does to start an eFacturas option: it hands its command line
' (user password KEY [params…]) to CLS_Execute.ExecuteOption with the folder holding lorvavex.sys (here its own output
' folder), prints the answer, and keeps running while a screen the option left open (CCB, CCB2 show theirs without
' waiting) is shown.
Imports LORVAVEX.MINETRA.Satelites.Dalvatix.eFacturasWinForms

Module Program
    <STAThread>
    Sub Main(ByVal args As String())
        Dim answer = New CLS_Execute().ExecuteOption("", String.Join(" ", args), AppDomain.CurrentDomain.BaseDirectory)
        Console.WriteLine("OK: {0}", answer.OK)
        Console.WriteLine("Description: {0}", answer.Description)
        If Application.OpenForms.Count > 0 Then Application.Run(Application.OpenForms(0))
    End Sub
End Module
