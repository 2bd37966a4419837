' Stand-in for the missing LORVAVEX.PROCNASA framework: C# files hold `using` directives for these namespaces
' without using a member of them; C# needs each namespace to exist, so each holds one internal marker.
Namespace LORVAVEX.PROCNASA.Language
    Friend Class NamespaceMarker
    End Class
End Namespace
Namespace LORVAVEX.PROCNASA.FRMWK
    Friend Class NamespaceMarker
    End Class
End Namespace
Namespace LORVAVEX.PROCNASA.CoreFoundation
    Friend Class NamespaceMarker
    End Class
End Namespace
