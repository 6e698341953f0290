Imports System.Reflection
Imports ZENLELIX.ZenvoTia.DX11.System

''' <summary>
''' Starts the engine as its users do and raises the window events that a person would.
''' </summary>
Friend Module Harness

    ''' <summary>
    ''' The viewer program's own start (Program.Start): the main window shown.
    ''' </summary>
    Friend Function StartViewer() As DX11.System.System
        Dim viewer As New DX11.System.System
        Dim messages() As String = Nothing
        Assert.True(Program.Start(viewer, messages))
        Return viewer
    End Function

    ''' <summary>
    ''' A host form with a picture box of the given size, as a host program embeds the engine.
    ''' </summary>
    Friend Function StartHost(ByVal width As Integer, ByVal height As Integer, Optional ByVal multisampling As Boolean? = Nothing) As DX11.System.System
        Dim host As New Form()
        Dim picture As New PictureBox()
        host.Controls.Add(picture)
        host.Show()
        Dim engine As New DX11.System.System
        Dim messages() As String = Nothing
        engine.InitializeConfiguration("Host", width, height)
        engine.InitializeWindows(picture)
        engine.InitializeInput()
        If multisampling.HasValue Then
            Assert.True(engine.InitializeGraphics(picture, messages, multisampling.Value))
        Else
            Assert.True(engine.InitializeGraphics(picture, messages))
        End If
        engine.Enabled = True
        Return engine
    End Function

    Friend Sub Close(ByVal engine As DX11.System.System)
        Dim host As Form = If(engine.UsingPictureBox, engine.MainPicture.FindForm(), Nothing)
        engine.Shutdown()
        If host IsNot Nothing Then host.Dispose()
    End Sub

    ''' <summary>
    ''' Presses a key on the main window, as the keyboard does; the key stays down.
    ''' </summary>
    Friend Sub PressKey(ByVal viewer As DX11.System.System, ByVal key As Keys)
        Raise(viewer.MainForm, "OnKeyDown", New KeyEventArgs(key))
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Runs the viewer's frame loop (System.Run, which wires the window's key and mouse events)
    ''' and does the action on a timer tick once it has started; the action ends by closing the
    ''' window. Returns False when the window did not close within five seconds; the loop is then
    ''' ended by closing it. A failure inside the action ends the loop and is thrown here.
    ''' </summary>
    Friend Function RunUntilClosed(ByVal viewer As DX11.System.System, ByVal action As Action) As Boolean
        Dim closedInTime As Boolean = True
        Dim failure As Exception = Nothing
        Dim start As New Timer() With {.Interval = 200}
        Dim failsafe As New Timer() With {.Interval = 5000}
        AddHandler start.Tick, Sub()
                                   start.Stop()
                                   Try
                                       action()
                                   Catch ex As Exception
                                       failure = ex
                                       viewer.MainForm.Close()
                                   End Try
                               End Sub
        AddHandler failsafe.Tick, Sub()
                                      failsafe.Stop()
                                      closedInTime = False
                                      viewer.MainForm.Close()
                                  End Sub
        start.Start()
        failsafe.Start()
        viewer.Run(Nothing)
        failsafe.Stop()
        If failure IsNot Nothing Then
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        End If
        Return closedInTime
    End Function

    ''' <summary>
    ''' Calls a control's protected On... method, which raises the event to its handlers.
    ''' </summary>
    Friend Sub Raise(ByVal target As Control, ByVal onMethod As String, ByVal args As EventArgs)
        Dim method As MethodInfo = target.GetType().GetMethod(onMethod, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {args.GetType()}, Nothing)
        method.Invoke(target, {args})
    End Sub

    ''' <summary>
    ''' A private field of the system, such as the dialogs it keeps.
    ''' </summary>
    Friend Function FieldOf(Of T)(ByVal owner As Object, ByVal name As String) As T
        Return CType(owner.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(owner), T)
    End Function

    Friend Function Mouse(ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer, Optional ByVal delta As Integer = 0) As MouseEventArgs
        Return New MouseEventArgs(button, 1, x, y, delta)
    End Function

End Module
