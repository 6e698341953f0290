Namespace DX11.Sytem
    ''' <summary>
    ''' Declared in the Sytem namespace, not System as SystemConfiguration is.
    ''' </summary>
    Friend Class SystemTime
    End Class
End Namespace
