Namespace My.Resources

    ''' <summary>
    ''' The program's bitmaps, read from the resources compiled from Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("ZENLELIX.ZenvoTia.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' The concrete texture of InitializeOneModel.
        ''' </summary>
        Friend ReadOnly Property conc() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("conc"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>
        ''' The steel texture of InitializeOneModel.
        ''' </summary>
        Friend ReadOnly Property Steel() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Steel"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
