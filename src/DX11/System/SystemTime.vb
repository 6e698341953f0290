Namespace DX11.System
    ''' <summary>
    ''' Declares a class visible only within its own assembly, with no members.
    ''' </summary>
    Friend Class SystemTime
    End Class
End Namespace
