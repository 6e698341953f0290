''' <summary>
''' The viewer program: opens the engine in its own window and renders frames until the window
''' closes (Escape closes it).
''' </summary>
Module Program

    Sub Main()
        Dim viewer As New DX11.System.System
        Dim messages() As String = Nothing
        If Not Start(viewer, messages) Then
            MessageBox.Show("The viewer could not start." & vbCrLf & String.Join(vbCrLf, If(messages, New String() {})).Trim(),
                            "ZenvoTia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        viewer.Run(messages)
        viewer.Shutdown()
    End Sub

    ''' <summary>
    ''' Initializes the viewer, gives the camera its home view (above and to one side of the floor,
    ''' looking at its centre; stored for PerformZoomAll), sets the walk step (a 100-pixel drag walks
    ''' or lifts half the floor's width) and shows the main window. Returns False, with the messages
    ''' of Initialize, when the start fails.
    ''' </summary>
    Friend Function Start(ByVal viewer As DX11.System.System, ByRef messages() As String) As Boolean
        If Not viewer.Initialize(messages) Then
            Return False
        End If
        viewer.Graphics.InitializeCamera(0.0F, -15.0F, 10.0F, 0.0F, 0.0F, 0.0F)
        viewer.SetWalkStep(0.05)
        viewer.ShowWindow(Nothing)
        Return True
    End Function

End Module
