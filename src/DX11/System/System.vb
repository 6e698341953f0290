' Hosts a DirectX 11 viewer: it creates a configuration, a keyboard input tracker and a renderer,
' and draws either into a Form it builds itself or into a PictureBox supplied by the caller. Run
' wires the form events and loops a frame render plus Application.DoEvents until FormClosed sets
' isFormClosed. The mouse handlers share m_MouseDown, the last mouse position and
' m_CurrentMouseMode: a press picks a mode, each move applies only the delta since the previous
' event, and a release restores or finishes the mode. The view is held in two places, m_ZoomFactor
' here and the DX/DY offsets on Graphics.D3D. Every zoom, pan and fit method reads both, builds an
' off-centre projection and writes both back, so they must change together.
Imports System.Configuration
Imports System.Windows.Forms
Imports System.Math
Imports ZENLELIX.ZenvoTia.DX11.Inputs
Imports ZENLELIX.ZenvoTia.DX11.Graphics
Imports SharpDX

Namespace DX11.System
Public Class System
    Implements ICloneable
    ''' <summary>
    ''' Holds one of "DynamicRotation", "Pan", "Walk", "Rotate" or "Elevator", the strings the mouse
    ''' handlers test for. Any other value makes FormMouseMove ignore the drag. The constructor
    ''' starts it at "DynamicRotation".
    ''' </summary>
    Private m_CurrentMouseMode As String
    Public Property CurrentMouseMode() As String
        Get
            Return m_CurrentMouseMode
        End Get
        Set(ByVal value As String)
            m_CurrentMouseMode = value
        End Set
    End Property

    ''' <summary>
    ''' When True, FormMouseDown and FormMouseUp leave m_CurrentMouseMode alone, so every button
    ''' drags in whatever mode the caller set. A left double click sets it back to False.
    ''' </summary>
    Private m_FixedMouseMode As Boolean = False
    Public Property FixedMouseMode() As Boolean
        Get
            Return m_FixedMouseMode
        End Get
        Set(ByVal value As Boolean)
            m_FixedMouseMode = value
        End Set
    End Property
    Private Property ApplicationHandle() As System
        Get
            Return m_ApplicationHandle
        End Get
        Set(ByVal value As System)
            m_ApplicationHandle = value
        End Set
    End Property
    Private Property ApplicationName() As String
        Get
            Return m_ApplicationName
        End Get
        Set(ByVal value As String)
            m_ApplicationName = value
        End Set
    End Property
    Public Property MainForm() As Form
        Get
            Return m_MainForm
        End Get
        Set(ByVal value As Form)
            m_MainForm = value
        End Set
    End Property
    Public Property MainPicture() As PictureBox
        Get
            Return m_MainPicture
        End Get
        Set(ByVal value As PictureBox)
            m_MainPicture = value
        End Set
    End Property
    ''' <summary>
    ''' Decides whether the size-dependent math reads MainPicture or MainForm. Only the two
    ''' InitializeWindows overloads assign it.
    ''' </summary>
    Public UsingPictureBox As Boolean = False
    Private Property CurrentFormWindowState() As FormWindowState
        Get
            Return m_CurrentFormWindowState
        End Get
        Set(ByVal value As FormWindowState)
            m_CurrentFormWindowState = value
        End Set
    End Property
    Public Property Configuration() As SystemConfiguration
        Get
            Return m_Configuration
        End Get
        Private Set(ByVal value As SystemConfiguration)
            m_Configuration = value
        End Set
    End Property
    Public Property Input() As Inputs.Input
        Get
            Return m_Input
        End Get
        Private Set(ByVal value As Inputs.Input)
            m_Input = value
        End Set
    End Property
    Public Property Graphics() As Graphics.Graphics
        Get
            Return m_Graphics
        End Get
        Private Set(ByVal value As Graphics.Graphics)
            m_Graphics = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the configuration object, so one of the Initialize or InitializeConfiguration
    ''' calls must run first. The new value is used the next time a projection matrix is built.
    ''' </summary>
    Public Sub SetScreenNear(ByVal InValue As Single)
        m_Configuration.SetScreenNear(InValue)
    End Sub
    Public Sub SetScreendepth(ByVal invalue As Single)
        m_Configuration.SetScreendepth(invalue)
    End Sub
    ''' <summary>
    ''' Changes only the stored factor. Nothing is redrawn until RecalculateMatrices or another
    ''' projection method rebuilds the matrix from it.
    ''' </summary>
    Public Sub SetZoomFactor(ByVal InValue As Single)
        m_ZoomFactor = InValue
    End Sub
    Public ReadOnly Property ZoomFactor() As Single
        Get
            Return m_ZoomFactor
        End Get
    End Property
    ''' <summary>
    ''' Scales the pixel deltas of Walk and Elevator drags into world movement. For example, a 10 px
    ''' drag with a step of 0.5 moves the camera by 5 units.
    ''' </summary>
    Public Property WalkStep() As Double
        Get
            Return m_WalkStep
        End Get
        Private Set(ByVal value As Double)
            m_WalkStep = value
        End Set
    End Property
    Public Sub SetWalkStep(ByVal Invalue As Double)
        m_WalkStep = Invalue
    End Sub

    Private m_OrthoView As Integer
    ''' <summary>
    ''' Zero allows perspective projection and the camera gestures. Any nonzero value forces the
    ''' orthographic matrix, and FormMouseMove then skips rotation, walk, rotate and elevator drags.
    ''' </summary>
    Public Property OrthoView() As Integer
        Get
            Return m_OrthoView
        End Get
        Set(ByVal value As Integer)
            m_OrthoView = value
        End Set
    End Property
    Public Sub SetOrthoView(ByVal Invalue As Integer)
        m_OrthoView = Invalue
    End Sub
    Public Property Perspective() As Boolean
        Get
            Return m_Perspective
        End Get
        Set(ByVal value As Boolean)
            m_Perspective = value
        End Set
    End Property
    Public Sub SetPerspective(ByVal Invalue As Boolean)
        m_Perspective = Invalue
    End Sub
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property
    Public Property DoMultiSampling() As Boolean
        Get
            Return m_DoMultiSampling
        End Get
        Set(ByVal value As Boolean)
            m_DoMultiSampling = value
        End Set
    End Property
    ''' <summary>
    ''' Set by FormMouseDown and cleared by FormMouseUp. FormMouseMove does nothing while it is
    ''' False.
    ''' </summary>
    Public m_MouseDown As Boolean
    ''' <summary>
    ''' Last mouse position in control pixels. Each drag step and PerformZoomWheelIn3D overwrite it,
    ''' so the next move measures only the new delta.
    ''' </summary>
    Private m_MouseDownX As Integer
    Private m_MouseDownY As Integer
    ''' <summary>
    ''' Mode saved when the middle button starts a plain pan, restored when the middle button is
    ''' released.
    ''' </summary>
    Private m_PreviousMouseMode As String
    ''' <summary>
    ''' Size of one control pixel in projection units. In orthographic mode this is world units per
    ''' pixel, because the window width R - L comes out as pixel width times this factor.
    ''' </summary>
    Public m_ZoomFactor As Single
    ''' <summary>
    ''' Copy of the zoom factor taken at the end of InitializeProjectionMatrix.
    ''' </summary>
    Public m_ZoomFactorOriginal As Single
    Private m_LightForm As LightForm
    Private m_TextureForm As TextureForm
    Private m_ApplicationHandle As System
    Private m_ApplicationName As String
    Private m_MainForm As Form
    Private m_MainPicture As PictureBox
    Private m_CurrentFormWindowState As FormWindowState
    Private m_Configuration As SystemConfiguration
    Private m_Input As Inputs.Input
    Private m_Graphics As Graphics.Graphics
    Private m_WalkStep As Double
    Private m_Perspective As Boolean = True
    Private _Enabled As Boolean
    Private m_DoMultiSampling As Boolean

    ''' <summary>
    ''' Set only by FormClosed. It ends the Run loop and makes MainLoop return at once.
    ''' </summary>
    Private isFormClosed As Boolean = False
    Private formIsResizing As Boolean = False
    ''' <summary>
    ''' Starts in dynamic rotation at zoom 1 with perspective allowed (m_Perspective defaults to
    ''' True). No configuration, input, graphics or window exists until an Initialize method runs.
    ''' </summary>
    Public Sub New()
        ' Lets SharpDX release COM objects from their finalizers. Shutdown and Clear depend on
        ' this when they force a collection and wait for pending finalizers.
        SharpDX.Configuration.EnableReleaseOnFinalizer = True
        m_CurrentMouseMode = "DynamicRotation"
        m_ZoomFactor = 1.0F
        m_OrthoView = 0
    End Sub

    ''' <summary>
    ''' Creates the configuration only once. Later calls keep the existing object and still return
    ''' True.
    ''' </summary>
    Public Function InitializeConfiguration() As Boolean
        ' Create the configuration object
        If Configuration Is Nothing Then
            Configuration = New SystemConfiguration
        End If
        Return True
    End Function
    ''' <summary>
    ''' Size and title are used only when no configuration exists yet. Otherwise the arguments are
    ''' ignored.
    ''' </summary>
    Public Function InitializeConfiguration(ByVal intitle As String, ByVal inwidth As Integer, ByVal inheight As Integer) As Boolean
        ' Create the configuration object
        If Configuration Is Nothing Then
            Configuration = New SystemConfiguration(intitle, inwidth, inheight)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Input is created and initialized only once. A later call returns True without touching it.
    ''' </summary>
    Public Function InitializeInput() As Boolean
        If Input Is Nothing Then
            ' Create the input object.  This object will be used to handle reading the keyboard input from the user.
            Input = New Inputs.Input
            ' Initialize the input object.
            Input.Initialize()
        End If

        Return True
    End Function
    ''' <summary>
    ''' Binds the renderer to MainForm.Handle, so InitializeWindows must already have built the
    ''' form. If the renderer's Initialize fails, the method returns False but Graphics stays
    ''' assigned, so a later call returns True without trying again.
    ''' </summary>
    Public Function InitializeGraphics(ByVal inString() As String) As Boolean
        ' Create the graphics object.  This object will handle rendering all the graphics for this application.
        If Graphics Is Nothing Then
            Graphics = New Graphics.Graphics(Me)
            If Graphics.Initialize(Configuration, Me.MainForm.Handle, inString) = False Then
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Same as the form overload, except the renderer draws into the given picture box's handle.
    ''' </summary>
    Public Function InitializeGraphics(ByVal inPictureBox As PictureBox, ByRef inString() As String) As Boolean
        ' Create the graphics object.  This object will handle rendering all the graphics for this application.
        If Graphics Is Nothing Then
            Graphics = New Graphics.Graphics(Me)
            If Graphics.Initialize(Configuration, inPictureBox.Handle, inString) = False Then
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Passes the multisampling choice to the renderer's Initialize.
    ''' </summary>
    Public Function InitializeGraphics(ByVal inPictureBox As PictureBox, ByRef inString() As String, ByVal DoMultiSampling As Boolean) As Boolean
        ' Create the graphics object.  This object will handle rendering all the graphics for this application.
        If Graphics Is Nothing Then
            Graphics = New Graphics.Graphics(Me)
            If Graphics.Initialize(Configuration, inPictureBox.Handle, inString, DoMultiSampling) = False Then
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Full form-hosted setup. The order matters: the configuration supplies the window size, the
    ''' window supplies the handle that the renderer binds to, and input is ready before the first
    ''' frame. Enabled is set to True before anything else, so RenderFrame works even if
    ''' initialization later fails.
    ''' </summary>
    Public Function Initialize(ByRef inString() As String) As Boolean
        Me.Enabled = True
        ' Create the configuration object
        If Configuration Is Nothing Then
            Configuration = New SystemConfiguration
        End If
        ' Builds MainForm at the configured size. This must run before the renderer is created,
        ' because the renderer takes MainForm.Handle.
        InitializeWindows()
        If Input Is Nothing Then
            ' Create the input object.  This object will be used to handle reading the keyboard input from the user.
            Input = New Inputs.Input
            ' Initialize the input object.
            Input.Initialize()
        End If

        ' Create the graphics object.  This object will handle rendering all the graphics for this application.
        If Graphics Is Nothing Then
            Graphics = New Graphics.Graphics(Me)
            ' A renderer failure returns False before m_DoMultiSampling is set to True.
            If Graphics.Initialize(Configuration, Me.MainForm.Handle, inString) = False Then
                Return False
            End If
        End If
        m_DoMultiSampling = True
        Return True
    End Function
    ''' <summary>
    ''' Switches the size math to MainForm. The form is built only on the first call, with no icon
    ''' and no taskbar entry. It is not shown here; Run or ShowWindow shows it.
    ''' </summary>
    Public Sub InitializeWindows()
        UsingPictureBox = False
        If MainForm Is Nothing Then
            ' Give the application a name.
            ApplicationHandle = Me
            ApplicationName = "Engine"
            MainForm = New Form
            With MainForm
                ' Sets the client area to the configured size.
                .ClientSize = New Size(Configuration.Width, Configuration.Height)
                .FormBorderStyle = SystemConfiguration.BorderStyle
                .ShowIcon = False
                .ShowInTaskbar = False
            End With
        End If
    End Sub
    ''' <summary>
    ''' Switches the size math to the caller's picture box and resizes that box to the configured
    ''' size. MainForm is not created or changed here.
    ''' </summary>
    Public Sub InitializeWindows(ByVal inPictureBox As PictureBox)
        UsingPictureBox = True
        m_MainPicture = inPictureBox
        ' Give the application a name.
        ApplicationHandle = Me
        ApplicationName = "Engine"
        inPictureBox.ClientSize = New Size(Configuration.Width, Configuration.Height)
    End Sub
    Public Sub ShowWindow(ByVal inform As Form)
        ' Shows MainForm as an owned window of inform, so it stays above its owner. MainForm must
        ' already exist.
        MainForm.Show(inform)
    End Sub
#Region "EventHandlers"
    Public Sub FormClosed(ByVal o As Object, ByVal args As EventArgs)
        isFormClosed = True
    End Sub
    Public Sub FormMouseEnter(ByVal o As Object, ByVal args As EventArgs)
    End Sub
    Public Sub FormMouseLeave(ByVal o As Object, ByVal args As EventArgs)
    End Sub
    ''' <summary>
    ''' Reacts only when WindowState changes, such as minimize, maximize or restore. Edge dragging
    ''' is handled once in FormResizeEnd. The new state is recorded so that the next call compares
    ''' against it.
    ''' </summary>
    Public Sub FormResize(ByVal o As Object, ByVal args As EventArgs)
        If MainForm.WindowState <> CurrentFormWindowState Then
            HandleResize(o, args)
        End If
        CurrentFormWindowState = MainForm.WindowState
    End Sub
    Public Sub FormResizeBegin(ByVal o As Object, ByVal args As EventArgs)
        formIsResizing = True
    End Sub
    Public Sub FormResizeEnd(ByVal o As Object, ByVal args As EventArgs)
        formIsResizing = False
        HandleResize(o, args)

    End Sub
#End Region
    ''' <summary>
    ''' Runs one iteration of the Run loop. When Frame reports Escape or a renderer failure, the
    ''' form is closed, which ends the loop through FormClosed.
    ''' </summary>
    Public Sub MainLoop()
        If isFormClosed Then
            Exit Sub
        End If
        ' Check if the user pressed escape and wants to exit the application.
        ' Do the frame processing for the graphics object.
        If Not Frame() Then
            [Exit]()
        End If
    End Sub
    ''' <summary>
    ''' Entry point for hosts that drive frames themselves, such as a picture-box host. Nothing is
    ''' drawn while Enabled is False, and only Initialize(inString) sets Enabled to True.
    ''' </summary>
    Public Sub RenderFrame()
        If Enabled Then
            ' Check if the user pressed escape and wants to exit the application.
            ' Do the frame processing for the graphics object.
            If Not Frame() Then
                [Exit]()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same gate as RenderFrame, but it asks the renderer for a blank frame and skips the Escape
    ''' check.
    ''' </summary>
    Public Sub RenderFrameBlank()
        If Enabled Then
            ' Do the frame processing for the graphics object.
            If Not FrameBlank() Then
                [Exit]()
            End If
        End If
    End Sub

#Region "Mouse_Operations"
    ''' <summary>
    ''' Records the press point for the first drag delta and, unless FixedMouseMode is set, picks a
    ''' mode from the button and modifier keys.
    ''' </summary>
    Public Sub FormMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        m_MouseDown = True
        m_MouseDownX = e.X
        m_MouseDownY = e.Y
        ' Keys.Shift, Keys.Control and Keys.Alt are &H10000, &H20000 and &H40000, so dividing by
        ' &H10000 gives 1 for Shift alone, 2 for Ctrl, 4 for Alt and 3 for Shift+Ctrl. For
        ' example, Shift+Left gives 1, which selects Rotate. Ctrl+Left gives 2, which matches no
        ' branch and keeps the current mode.
        Dim iKeyCode As Integer = Control.ModifierKeys \ &H10000
        ' holds which key was pressed
        If Not m_FixedMouseMode Then
            If e.Button = MouseButtons.Middle Then
                If iKeyCode = 0 Then
                    ' Saves the current mode so the middle-button release in FormMouseUp can
                    ' return to it.
                    m_PreviousMouseMode = m_CurrentMouseMode
                    m_CurrentMouseMode = "Pan"
                ElseIf iKeyCode = 1 Then
                    m_CurrentMouseMode = "DynamicRotation"
                End If
            ElseIf e.Button = MouseButtons.Left Then
                If iKeyCode = 0 Then
                    m_CurrentMouseMode = "Walk"
                ElseIf iKeyCode = 1 Then
                    m_CurrentMouseMode = "Rotate"
                End If
            ElseIf e.Button = MouseButtons.Right Then
                ' The right button always selects Elevator, whatever modifiers are held.
                m_CurrentMouseMode = "Elevator"
            End If
        End If
        Select Case m_CurrentMouseMode
            Case "DynamicRotation"
            Case "Pan"
            Case "Walk"
            Case "Rotate"
            Case "Elevator"
        End Select
    End Sub
    ''' <summary>
    ''' Rebuilds the projection from the current zoom factor, the D3D offsets and the control size,
    ''' for example after SetZoomFactor or a resize. In orthographic mode, with Wdd 800, zoom 0.01
    ''' and DX 0.1, the window runs from L = -4 - 0.8 = -4.8 to R = 4 - 0.8 = 3.2. That is 8 units
    ''' wide, shifted by DX times its width.
    ''' </summary>
    Public Sub RecalculateMatrices()
        Dim zoomX As Double
        Dim DX As Double
        Dim DY As Double
        Dim R As Single
        Dim L As Single
        Dim T As Single
        Dim B As Single
        Dim Wdd As Double
        Dim Hdd As Double
        Dim ProjectionMatrix As SharpDX.Matrix

        zoomX = m_ZoomFactor

        If UsingPictureBox Then
            Wdd = MainPicture.Width
            Hdd = MainPicture.Height
        Else
            Wdd = MainForm.Width
            Hdd = MainForm.Height
        End If

        ' The offsets are stored as fractions of the control size scaled by zoom. Reading them
        ' here and writing them back below keeps them in the Single form used everywhere else.
        DX = CSng(Graphics.D3D.DX * Wdd / Wdd)
        DY = CSng(Graphics.D3D.DY * Hdd / Hdd)

        ' Orthographic windows are in world units. The perspective branch divides by the control
        ' size to get near-plane extents, then scales T and B by Hdd/Wdd to keep the aspect ratio.
        ' For example, with 800x600, zoom 1 and no offset, L and R are ±0.5 and T and B are
        ' ±0.375.
        If m_OrthoView <> 0 OrElse Not m_Perspective Then
            L = CSng(-Wdd / 2 * zoomX - DX * zoomX * Wdd)
            R = CSng(Wdd / 2 * zoomX - DX * zoomX * Wdd)
            T = CSng(Hdd / 2 * zoomX + DY * zoomX * Hdd)
            B = CSng(-Hdd / 2 * zoomX + DY * zoomX * Hdd)
        Else
            L = CSng((-Wdd / 2 * zoomX - DX * zoomX * Wdd) / Wdd)
            R = CSng((Wdd / 2 * zoomX - DX * zoomX * Wdd) / Wdd)
            T = CSng((Hdd / 2 * zoomX + DY * zoomX * Hdd) / Hdd)
            B = CSng((-Hdd / 2 * zoomX + DY * zoomX * Hdd) / Hdd)
            T = CSng(T * Hdd / Wdd)
            B = CSng(B * Hdd / Wdd)

        End If
        ' This test is the exact complement of the one above, so the matrix type always matches
        ' the way the limits were computed.
        If m_OrthoView = 0 AndAlso m_Perspective Then
            ProjectionMatrix = SharpDX.Matrix.PerspectiveOffCenterRH(L, R, B, T, Configuration.ScreenNear, Configuration.ScreenDepth)
        Else
            ProjectionMatrix = OrthoOffCenterRH(L, R, B, T, Configuration.ScreenNear, Configuration.ScreenDepth)
        End If

        Graphics.D3D.SetProjectMatrix(ProjectionMatrix)

        Graphics.D3D.DX = CSng(DX)
        Graphics.D3D.DY = CSng(DY)

        ' Update the display
        If UsingPictureBox Then
            ' With zero deltas, PerformDynamicRotation rebuilds the camera position from its own
            ' spherical angles, which gives back the same position up to rounding. The call
            ' therefore just re-applies the camera after the projection change.
            PerformDynamicRotation(MainPicture, 0, 0, 0.0, 0.0)
        Else
            PerformDynamicRotation(MainForm, 0, 0, 0.0, 0.0)
        End If
    End Sub
    ''' <summary>
    ''' Each mode applies only the movement since the previous event and then stores e.X and e.Y, so
    ''' fast and slow drags cover the same total distance.
    ''' </summary>
    Public Sub FormMouseMove(ByVal Sender As Object, ByVal e As MouseEventArgs)
        If Not m_MouseDown Then
            Exit Sub
        End If
        Dim DX As Double
        Dim DY As Double
        Dim R As Single
        Dim L As Single
        Dim T As Single
        Dim B As Single
        Dim Wdd As Double
        Dim Hdd As Double
        Dim ProjectionMatrix As SharpDX.Matrix
        Select Case m_CurrentMouseMode
            ' Rotation is skipped in an orthographic view, but the stored position is still
            ' updated, so switching back does not cause a jump.
            Case "DynamicRotation"
                If m_OrthoView = 0 Then
                    If UsingPictureBox Then
                        PerformDynamicRotation(MainPicture, e.X, e.Y, m_MouseDownX, m_MouseDownY)
                    Else
                        PerformDynamicRotation(MainForm, e.X, e.Y, m_MouseDownX, m_MouseDownY)
                    End If
                End If
                m_MouseDownX = e.X
                m_MouseDownY = e.Y
            Case "Pan"
                Dim zoomX As Double
                zoomX = m_ZoomFactor

                If UsingPictureBox Then
                    Wdd = MainPicture.Width
                    Hdd = MainPicture.Height
                Else
                    Wdd = MainForm.Width
                    Hdd = MainForm.Height
                End If

                ' Adds the pixel delta to the offset as a fraction of the size. For example, with
                ' Wdd 800 and DX 0, a 40 px drag to the right gives DX 0.05. The orthographic
                ' window then shifts left by 40 pixels' worth of world units, so the scene follows
                ' the cursor.
                DX = CSng((Graphics.D3D.DX * Wdd + (e.X - m_MouseDownX)) / Wdd)
                DY = CSng((Graphics.D3D.DY * Hdd + (e.Y - m_MouseDownY)) / Hdd)

                If m_OrthoView <> 0 OrElse Not m_Perspective Then
                    L = CSng(-Wdd / 2 * zoomX - DX * zoomX * Wdd)
                    R = CSng(Wdd / 2 * zoomX - DX * zoomX * Wdd)
                    T = CSng(Hdd / 2 * zoomX + DY * zoomX * Hdd)
                    B = CSng(-Hdd / 2 * zoomX + DY * zoomX * Hdd)
                Else
                    L = CSng((-Wdd / 2 * zoomX - DX * zoomX * Wdd) / Wdd)
                    R = CSng((Wdd / 2 * zoomX - DX * zoomX * Wdd) / Wdd)
                    T = CSng((Hdd / 2 * zoomX + DY * zoomX * Hdd) / Hdd)
                    B = CSng((-Hdd / 2 * zoomX + DY * zoomX * Hdd) / Hdd)
                    T = CSng(T * Hdd / Wdd)
                    B = CSng(B * Hdd / Wdd)
                End If

                If m_OrthoView = 0 AndAlso m_Perspective Then
                    ProjectionMatrix = SharpDX.Matrix.PerspectiveOffCenterRH(L, R, B, T, Configuration.ScreenNear, Configuration.ScreenDepth)
                Else
                    ProjectionMatrix = OrthoOffCenterRH(L, R, B, T, Configuration.ScreenNear, Configuration.ScreenDepth)
                End If

                Graphics.D3D.SetProjectMatrix(ProjectionMatrix)

                Graphics.D3D.DX = CSng(DX)
                Graphics.D3D.DY = CSng(DY)
                m_MouseDownX = e.X
                m_MouseDownY = e.Y
                If UsingPictureBox Then
                    PerformDynamicRotation(MainPicture, 0, 0, 0.0, 0.0)
                Else
                    PerformDynamicRotation(MainForm, 0, 0, 0.0, 0.0)
                End If
            ' Left-drag walk works on the horizontal plane. Dragging up 10 px with WalkStep 0.5
            ' gives MoveDY = -5, which MoveFocus turns into 5 units forward toward the focus. A
            ' horizontal drag slides the camera sideways.
            Case "Walk"
                Dim MoveDX As Single
                Dim MoveDY As Single
                If m_OrthoView <> 0 Then
                    Exit Select
                End If
                ' e.Button here is the set of buttons held during the move. Holding the right
                ' button while in Walk mode changes only the height.
                If e.Button = MouseButtons.Right Then
                    MoveDY = CSng(-(m_MouseDownY - e.Y) * m_WalkStep)

                    MoveVertically(MoveDY)
                    m_MouseDownX = e.X
                    m_MouseDownY = e.Y
                    Exit Select
                End If
                MoveDX = CSng(-(m_MouseDownX - e.X) * m_WalkStep)
                MoveDY = CSng(-(m_MouseDownY - e.Y) * m_WalkStep)
                MoveFocus(MoveDX, MoveDY)
                m_MouseDownX = e.X
                m_MouseDownY = e.Y
            Case "Rotate"
                Dim Angle As Single
                If m_OrthoView <> 0 Then
                    Exit Select
                End If
                ' One pixel of horizontal drag equals one degree. Angle is (e.X - old X) in
                ' radians, and Rotate receives its negative. A 10 px drag to the right therefore
                ' turns the view 10 degrees clockwise, seen from +Z.
                Angle = -CSng((m_MouseDownX - e.X) * 1 / 180 * Math.PI)
                Rotate(-Angle)
                m_MouseDownX = e.X
                m_MouseDownY = e.Y
            Case "Elevator"
                If m_OrthoView <> 0 Then
                    Exit Select
                End If
                ' Dragging up 10 px with WalkStep 0.5 gives -5. MoveVertically subtracts it from
                ' Z, so the camera and its focus rise by 5.
                Dim MoveDY As Single = CSng(-(m_MouseDownY - e.Y) * m_WalkStep)

                MoveVertically(MoveDY)
                m_MouseDownX = e.X
                m_MouseDownY = e.Y
        End Select
    End Sub
    ''' <summary>
    ''' Resets the camera to its stored home view and zoom. The zoom-wheel call with factor 1.0 at
    ''' the control centre has no cursor offset, so it only rebuilds the projection from the reset
    ''' zoom with zero offsets.
    ''' </summary>
    Public Sub FormMouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then
            Exit Sub
        End If
        FixedMouseMode = False
        PerformZoomAll()
        Dim Xd, Yd As Double
        If UsingPictureBox Then
            Xd = MainPicture.Width
            Yd = MainPicture.Height
        Else
            Xd = MainForm.Width
            Yd = MainForm.Height
        End If
        PerformZoomWheelIn3D(sender, 1.0, Xd / 2.0, Yd / 2.0)
    End Sub
    ''' <summary>
    ''' A middle-button release restores the mode saved when the pan started, unless FixedMouseMode
    ''' is set. Every recognized mode then rebuilds the legend lines once the drag ends.
    ''' </summary>
    Public Sub FormMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        m_MouseDown = False
        If Not m_FixedMouseMode AndAlso e.Button = MouseButtons.Middle Then
            m_CurrentMouseMode = m_PreviousMouseMode
        End If
        Select Case m_CurrentMouseMode
            Case "DynamicRotation"
                Graphics.CreateLegendLines()
            Case "Pan"
                Graphics.CreateLegendLines()
            Case "Walk"
                Graphics.CreateLegendLines()
            Case "Rotate"
                Graphics.CreateLegendLines()
            Case "Elevator"
                Graphics.CreateLegendLines()
        End Select

    End Sub
    ''' <summary>
    ''' Overload for callers that choose their own factor. A factor above 1 widens the visible
    ''' window (zoom out) and a factor below 1 narrows it (zoom in), centred on the cursor.
    ''' </summary>
    Public Sub FormMouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs, ByVal Factor As Single)
        Dim Xd As Double
        Dim Yd As Double
        Dim fact As Double = Factor
        If UsingPictureBox Then
            PerformZoomWheelIn3D(MainPicture, fact, e.X, e.Y)
            Xd = MainPicture.Width
            Yd = MainPicture.Height
        Else
            PerformZoomWheelIn3D(MainForm, fact, e.X, e.Y)
            Xd = MainForm.Width
            Yd = MainForm.Height
        End If
        Graphics.CreateLegendLines()
    End Sub
    Public Sub FormMouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim Xd, Yd, Factor As Double
        ' Scrolling back (negative Delta) zooms out by 10%. Scrolling forward multiplies the
        ' window by 1/1.1, about 0.909, so one step back and one step forward cancel out.
        If e.Delta < 0 Then
            Factor = 1.1
        Else
            Factor = 1 / 1.1
        End If
        If UsingPictureBox Then
            PerformZoomWheelIn3D(MainPicture, Factor, e.X, e.Y)
            Xd = MainPicture.Width
            Yd = MainPicture.Height
        Else
            PerformZoomWheelIn3D(MainForm, Factor, e.X, e.Y)
            Xd = MainForm.Width
            Yd = MainForm.Height
        End If
        Graphics.CreateLegendLines()
    End Sub
#End Region
    ''' <summary>
    ''' Zooms to a dragged rectangle given in control pixels. The rectangle is first widened or
    ''' heightened around its centre to match the control's aspect ratio, so the result is not
    ''' stretched. For example, on an 800x600 control a 200x100 box is 2:1, which is wider than 4:3,
    ''' so its height becomes 600*200/800 = 150. A click with no drag gives zero width and height,
    ''' which leads to a zero zoom factor. The Boolean result is never assigned.
    ''' </summary>
    Public Function PerformZoomWindow3D(ByVal rTarget2 As Control, ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double) As Boolean
        Graphics.Camera.GetPosition()
        Graphics.Camera.GetFocus()
        Dim xW As Single
        Dim yW As Single
        Dim R As Single
        Dim L As Single
        Dim T As Single
        Dim B As Single
        Dim Matrix2 As SharpDX.Matrix
        Dim tW As Double
        Dim tH As Double
        Dim Xa As Double
        Dim Ya As Double

        Dim newW As Double = Abs(X2 - X1)
        Dim newH As Double = Abs(Y2 - Y1)

        ' First check the limits, as in the past:
        If newW / newH > rTarget2.Width / rTarget2.Height Then
            ' Adjust "height" of window
            Dim adjH As Double = (Y1 + Y2) / 2 - rTarget2.Height / 2 * (newW / rTarget2.Width)
            Dim adjH2 As Double = (Y1 + Y2) / 2 + rTarget2.Height / 2 * (newW / rTarget2.Width)
            Y1 = adjH
            Y2 = adjH2
        Else
            ' Adjust "width" of window
            Dim adjW As Double = (X1 + X2) / 2 - rTarget2.Width / 2 * (newH / rTarget2.Height)
            Dim adjW2 As Double = (X1 + X2) / 2 + rTarget2.Width / 2 * (newH / rTarget2.Height)
            X1 = adjW
            X2 = adjW2
        End If
        ' Update width and height with adjusted values:
        newW = Abs(X2 - X1)
        newH = Abs(Y2 - Y1)
        ' Rest of transformation code works as in the past
        tW = rTarget2.Width / 2
        tH = rTarget2.Height / 2
        Xa = (X1 + X2) / 2
        Ya = (Y1 + Y2) / 2
        ' Convert to world coordinate, zoom on this:

        Dim zoomX As Double = m_ZoomFactor
        ' New offset that centres the rectangle. For example, with width 800, the rectangle centre
        ' at x 600 and DX 0, xW is -0.25. With newW 200 the window then spans 100 to 300 times
        ' zoom, which matches pixels 500 to 700 of the old view.
        xW = CSng((Graphics.D3D.DX * rTarget2.Width - (Xa - tW)) / rTarget2.Width)
        yW = CSng((Graphics.D3D.DY * rTarget2.Height - (Ya - tH)) / rTarget2.Height)
        If m_OrthoView <> 0 OrElse Not m_Perspective Then
            L = CSng(-(newW) / 2 * zoomX - xW * rTarget2.Width * zoomX)
            R = CSng((newW) / 2 * zoomX - xW * rTarget2.Width * zoomX)
            T = CSng((newH) / 2 * zoomX + yW * rTarget2.Height * zoomX)
            B = CSng(-(newH) / 2 * zoomX + yW * rTarget2.Height * zoomX)
        Else
            L = CSng(-(newW) / 2 * zoomX - xW * rTarget2.Width * zoomX) / (rTarget2.Width)
            R = CSng((newW) / 2 * zoomX - xW * rTarget2.Width * zoomX) / (rTarget2.Width)
            T = CSng((newH) / 2 * zoomX + yW * rTarget2.Height * zoomX) / (rTarget2.Height)
            B = CSng(-(newH) / 2 * zoomX + yW * rTarget2.Height * zoomX) / (rTarget2.Height)
            ' After the aspect fix, newH/newW equals the control's height-to-width ratio. This is
            ' the same aspect scaling RecalculateMatrices applies.
            T = CSng(T * newH / newW)
            B = CSng(B * newH / newW)
        End If

        If m_OrthoView = 0 AndAlso m_Perspective Then
            Matrix2 = SharpDX.Matrix.PerspectiveOffCenterRH(L, R, B, T, Configuration.ScreenNear, Configuration.ScreenDepth)
        Else
            Matrix2 = OrthoOffCenterRH(L, R, B, T, Configuration.ScreenNear, Configuration.ScreenDepth)
        End If
        Graphics.D3D.SetProjectMatrix(Matrix2)
        ' The new window is newW pixels of the old scale spread over the full control. A 200 px
        ' box on an 800 px control gives a quarter of the old factor, which is four times the
        ' magnification.
        m_ZoomFactor = CSng(newW * zoomX / rTarget2.Width)
        ' The limit formulas multiply the offset by zoom. Storing xW*zoom/newZoom keeps the world
        ' offset unchanged when RecalculateMatrices later uses the new factor.
        Graphics.D3D.DX = CSng((xW * zoomX) / m_ZoomFactor)
        Graphics.D3D.DY = CSng((yW * zoomX) / m_ZoomFactor)

    End Function
    ''' <summary>
    ''' Same rectangle zoom as PerformZoomWindow3D, but it always builds an orthographic matrix,
    ''' whatever OrthoView or Perspective say. The Boolean result is never assigned.
    ''' </summary>
    Public Function PerformZoomWindow(ByVal rTarget2 As Control, ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double) As Boolean
        Graphics.Camera.GetPosition()
        Graphics.Camera.GetFocus()
        Dim xW As Single
        Dim yW As Single
        Dim R As Single
        Dim L As Single
        Dim T As Single
        Dim B As Single
        Dim Matrix2 As SharpDX.Matrix
        Dim tW As Double
        Dim tH As Double
        Dim Xa As Double
        Dim Ya As Double
        Dim newW As Double = Math.Abs(X2 - X1)
        Dim newH As Double = Math.Abs(Y2 - Y1)
        ' First check the limits, as in the past:
        If newW / newH > rTarget2.Width / rTarget2.Height Then
            ' Adjust "height" of window
            Dim adjH As Double = (Y1 + Y2) / 2 - rTarget2.Height / 2 * (newW / rTarget2.Width)
            Dim adjH2 As Double = (Y1 + Y2) / 2 + rTarget2.Height / 2 * (newW / rTarget2.Width)
            Y1 = adjH
            Y2 = adjH2
        Else
            ' Adjust "width" of window
            Dim adjW As Double = (X1 + X2) / 2 - rTarget2.Width / 2 * (newH / rTarget2.Height)
            Dim adjW2 As Double = (X1 + X2) / 2 + rTarget2.Width / 2 * (newH / rTarget2.Height)
            X1 = adjW
            X2 = adjW2
        End If
        ' Update width and height with adjusted values:
        newW = Math.Abs(X2 - X1)
        newH = Math.Abs(Y2 - Y1)
        ' Rest of transformation code works as in the past
        tW = rTarget2.Width / 2
        tH = rTarget2.Height / 2
        Xa = (X1 + X2) / 2
        Ya = (Y1 + Y2) / 2
        ' Convert to world coordinate, zoom on this:
        Dim zoomX As Double = m_ZoomFactor
        xW = CSng((Graphics.D3D.DX * rTarget2.Width - (Xa - tW)) / rTarget2.Width)
        yW = CSng((Graphics.D3D.DY * rTarget2.Height - (Ya - tH)) / rTarget2.Height)
        L = CSng(-(newW) / 2 * zoomX - xW * rTarget2.Width * zoomX)
        R = CSng((newW) / 2 * zoomX - xW * rTarget2.Width * zoomX)
        T = CSng((newH) / 2 * zoomX + yW * rTarget2.Height * zoomX)
        B = CSng(-(newH) / 2 * zoomX + yW * rTarget2.Height * zoomX)
        Matrix2 = OrthoOffCenterRH(L, R, B, T, Configuration.ScreenNear, Configuration.ScreenDepth)
        Graphics.D3D.SetProjectMatrix(Matrix2)
        m_ZoomFactor = CSng(newW * zoomX / rTarget2.Width)
        Graphics.D3D.DX = CSng((xW * zoomX) / m_ZoomFactor)
        Graphics.D3D.DY = CSng((yW * zoomX) / m_ZoomFactor)

    End Function


    ''' <summary>
    ''' Zooms by fact around the cursor so that the world point under it stays put. For example,
    ''' with width 800, cursor at x 600, zoom 1 and fact 1.1, Xa = 220 - 200 = 20. The window
    ''' becomes -460 to 420 at 1.1 units per pixel, and pixel 600 still maps to world 200 as before.
    ''' </summary>
    Friend Function PerformZoomWheelIn3D(ByVal rTarget2 As Control, ByVal fact As Double, ByVal EX As Double, ByVal EY As Double) As Boolean
        Dim xW As Single
        Dim yW As Single
        Dim R As Single
        Dim L As Single
        Dim T As Single
        Dim B As Single
        Dim Matrix2 As SharpDX.Matrix

        Dim zoomX As Double = m_ZoomFactor
        Dim tW As Double = rTarget2.Width / 2
        Dim tH As Double = rTarget2.Height / 2
        Dim xr As Double = Graphics.D3D.DX
        Dim yr As Double = Graphics.D3D.DY

        ' Original width and height:
        Dim newW As Double = rTarget2.Width * fact
        Dim newH As Double = rTarget2.Height * fact
        ' World shift needed to keep the cursor point fixed: the cursor's distance from the centre
        ' times zoom times (fact - 1). It is zero at the centre and for fact 1.
        Dim Xa As Double = (EX - rTarget2.Width / 2) * fact * zoomX - (EX - rTarget2.Width / 2) * zoomX
        Dim Ya As Double = (EY - rTarget2.Height / 2) * fact * zoomX - (EY - rTarget2.Height / 2) * zoomX
        If m_OrthoView <> 0 OrElse Not m_Perspective Then
            L = CSng(-(newW) / 2 * zoomX - xr * rTarget2.Width * zoomX - Xa)
            R = CSng((newW) / 2 * zoomX - xr * rTarget2.Width * zoomX - Xa)
            T = CSng((newH) / 2 * zoomX + yr * rTarget2.Height * zoomX + Ya)
            B = CSng(-(newH) / 2 * zoomX + yr * rTarget2.Height * zoomX + Ya)
        Else
            L = CSng(-(newW) / 2 * zoomX - xr * rTarget2.Width * zoomX - Xa) / (rTarget2.Width)
            R = CSng((newW) / 2 * zoomX - xr * rTarget2.Width * zoomX - Xa) / (rTarget2.Width)
            T = CSng((newH) / 2 * zoomX + yr * rTarget2.Height * zoomX + Ya) / (rTarget2.Height)
            B = CSng(-(newH) / 2 * zoomX + yr * rTarget2.Height * zoomX + Ya) / (rTarget2.Height)
            T = CSng(T * newH / newW)
            B = CSng(B * newH / newW)
        End If

        If m_OrthoView = 0 AndAlso m_Perspective Then
            Matrix2 = SharpDX.Matrix.PerspectiveOffCenterRH(L, R, B, T, Configuration.ScreenNear, Configuration.ScreenDepth)
        Else
            Matrix2 = OrthoOffCenterRH(L, R, B, T, Configuration.ScreenNear, Configuration.ScreenDepth)
        End If

        Graphics.D3D.SetProjectMatrix(Matrix2)
        Graphics.D3D.DX = CSng(Xa / rTarget2.Width)
        Graphics.D3D.DY = CSng(Ya / rTarget2.Height)
        ' The new factor is simply fact times the old one. For example, 1 becomes 1.1.
        m_ZoomFactor = CSng(newW * zoomX / rTarget2.Width)
        ' Chosen so that DX times width times the new zoom equals the old offset plus Xa.
        ' RecalculateMatrices then reproduces exactly the window built here.
        Graphics.D3D.DX = CSng((xr * zoomX) / m_ZoomFactor + (Xa / rTarget2.Width) / m_ZoomFactor)
        Graphics.D3D.DY = CSng((yr * zoomX) / m_ZoomFactor + (Ya / rTarget2.Height) / m_ZoomFactor)
        ' Stores the cursor as the last mouse position, so a drag that follows measures from the
        ' zoom point.
        m_MouseDownX = CInt(EX)
        m_MouseDownY = CInt(EY)
    End Function

    ''' <summary>
    ''' Returns how many control pixels one world unit spans across the width. In orthographic mode
    ''' R - L is width times zoom, so the result is 1/zoom; zoom 0.01 gives 100 px per unit. A zero
    ''' width is replaced by 1, which makes the result equal the control width.
    ''' </summary>
    Public Function FindModelPixelPerUnit(ByVal rTarget2 As Control) As Double

        Dim zoomX As Double = m_ZoomFactor
        Dim tW As Double = rTarget2.Width / 2
        Dim tH As Double = rTarget2.Height / 2
        Dim xr As Double = Graphics.D3D.DX
        Dim yr As Double = Graphics.D3D.DY
        Dim L As Single
        Dim R As Single
        Dim B As Single
        Dim T As Single

        Dim newW As Double = rTarget2.Width
        Dim newH As Double = rTarget2.Height
        Dim Xa As Double = 0.0
        Dim Ya As Double = 0.0
        Dim Xdiff As Double
        Dim LookatPointDis As Double = (Graphics.Camera.GetPosition - Graphics.Camera.GetFocus).Length
        If m_OrthoView <> 0 OrElse Not m_Perspective Then
            L = CSng(-(newW) / 2 * zoomX - xr * rTarget2.Width * zoomX - Xa)
            R = CSng((newW) / 2 * zoomX - xr * rTarget2.Width * zoomX - Xa)
            T = CSng((newH) / 2 * zoomX + yr * rTarget2.Height * zoomX + Ya)
            B = CSng(-(newH) / 2 * zoomX + yr * rTarget2.Height * zoomX + Ya)
            Xdiff = R - L
            Dim Ydiff2 As Double = T - B
            If Xdiff = 0 Then Xdiff = 1
            If Ydiff2 = 0 Then
            End If
        Else
            L = CSng(-(newW) / 2 * zoomX - xr * rTarget2.Width * zoomX - Xa) / (rTarget2.Width)
            R = CSng((newW) / 2 * zoomX - xr * rTarget2.Width * zoomX - Xa) / (rTarget2.Width)
            T = CSng((newH) / 2 * zoomX + yr * rTarget2.Height * zoomX + Ya) / (rTarget2.Height)
            B = CSng(-(newH) / 2 * zoomX + yr * rTarget2.Height * zoomX + Ya) / (rTarget2.Height)
            Dim T2 As Single = CSng(T * newH / newW)
            Dim B2 As Single = CSng(B * newH / newW)
            ' Uses similar triangles to turn the near-plane width into the visible width at the
            ' camera-to-focus distance. For example, with zoom equal to ScreenNear, the width is
            ' that distance; at distance 50 on an 800 px control this gives 16 px per unit.
            Xdiff = (R - L) / Configuration.ScreenNear * LookatPointDis
            Dim Ydiff2 As Double = (T2 - B2) / Configuration.ScreenNear
        End If
        Return newW / Xdiff
    End Function

    ''' <summary>
    ''' Fits the world extent xmin..xmax, ymin..ymax into the control and sets the zoom and offsets
    ''' to match, so later pans and zooms continue from this view. The Boolean result is never
    ''' assigned.
    ''' </summary>
    Public Function InitializeProjectionMatrix(ByVal rTarget2 As Control, ByVal xmin As Double, ByVal ymin As Double, ByVal xmax As Double, ByVal ymax As Double, ByVal AperAngle As Double) As Boolean
        Dim Wd As Double
        Dim Hd As Double
        Dim zoomX As Double
        Dim Xa As Double
        Dim Ya As Double
        Dim L As Single
        Dim R As Single
        Dim B As Single
        Dim T As Single

        Dim ProjectionMatrix As SharpDX.Matrix
        If m_OrthoView = 0 AndAlso m_Perspective Then
            zoomX = m_ZoomFactor
            Wd = rTarget2.Width
            Hd = rTarget2.Height
            Xa = 0
            Ya = 0
            ' An aperture angle of zero keeps the current zoom with no offset and builds the
            ' default centred frustum.
            If AperAngle / 2 * PI / 180 = 0 Then
                L = CSng((-Wd / 2 * zoomX - Xa * zoomX * Wd) / Wd)
                R = CSng((Wd / 2 * zoomX - Xa * zoomX * Wd) / Wd)
                T = CSng((Hd / 2 * zoomX + Ya * zoomX * Hd) / Hd)
                B = CSng((-Hd / 2 * zoomX + Ya * zoomX * Hd) / Hd)
                T = CSng(T * Hd / Wd)
                B = CSng(B * Hd / Wd)
            Else
                ' Projects the extent onto the near plane with similar triangles. For example, an
                ' extent of 10 at focus distance 50 with ScreenNear 0.5 covers 0.1 on the near
                ' plane.
                Dim LookAtPointDis As Double = (Graphics.Camera.GetPosition - Graphics.Camera.GetFocus).Length
                Dim XL As Double = (xmax - xmin) / Wd
                Dim YL As Double = (ymax - ymin) / Hd
                ' Compares extent per pixel on each axis and fits the larger one, so both axes
                ' stay visible. The other axis's limits are then derived from the control's aspect
                ' ratio.
                If Abs(XL) > Abs(YL) Then
                    ' Com is the extent's centre on the near plane, so the frustum is shifted
                    ' off-centre to look at the middle of the extent.
                    Dim Com As Double = (ymax + ymin) / 2 / LookAtPointDis * Configuration.ScreenNear
                    B = CSng(-(ymax - ymin) / 2 / LookAtPointDis * Configuration.ScreenNear + Com)
                    T = CSng((ymax - ymin) / 2 / LookAtPointDis * Configuration.ScreenNear + Com)
                    Dim xmaxper As Double = xmax / (xmax - xmin)
                    Dim xminper As Double = xmin / (xmax - xmin)
                    R = CSng((T - B) / Hd * Wd * xmaxper)
                    L = CSng((T - B) / Hd * Wd * xminper)
                    ' Zoom and offsets are worked back from the frustum with the same formulas
                    ' RecalculateMatrices uses. For example, R - L equals zoom, and (L + R)/2
                    ' equals -DX times zoom, which gives Xa.
                    zoomX = (T - B) / Hd * Wd
                    Ya = Com / (T - B)
                    Xa = -(L + R) / 2 / zoomX
                Else
                    Dim Com As Double = (xmax + xmin) / 2 / LookAtPointDis * Configuration.ScreenNear
                    L = CSng(-(xmax - xmin) / 2 / LookAtPointDis * Configuration.ScreenNear + Com)
                    R = CSng((xmax - xmin) / 2 / LookAtPointDis * Configuration.ScreenNear + Com)
                    Dim ymaxper As Double = ymax / (ymax - ymin)
                    Dim yminper As Double = ymin / (ymax - ymin)
                    T = CSng((R - L) / Wd * Hd * ymaxper)
                    B = CSng((R - L) / Wd * Hd * yminper)
                    zoomX = R - L
                    Xa = -(Com / zoomX)
                    Ya = (B + T) / 2 / zoomX * Wd / Hd
                End If
            End If

            ProjectionMatrix = SharpDX.Matrix.PerspectiveOffCenterRH(L, R, B, T, Configuration.ScreenNear, Configuration.ScreenDepth)
            Graphics.D3D.DX = CSng(Xa)
            Graphics.D3D.DY = CSng(Ya)
            m_ZoomFactor = CSng(zoomX)
            Graphics.D3D.SetProjectMatrix(ProjectionMatrix)
        Else
            ' Orthographic fit. The extent is centred on the origin and the shorter side is grown
            ' to the control's aspect ratio. For example, on 800x600, x 0..100 and y 0..50 gives L
            ' and R of ±50, T and B of ±37.5, and zoom 0.125. The offsets are set to zero, so the
            ' window is centred on the origin, with only its size taken from the extent.
            Dim Wd2, Hd2 As Double
            Wd2 = rTarget2.Width
            Hd2 = rTarget2.Height
            L = CSng(xmin)
            R = CSng(xmax)
            B = CSng(ymin)
            T = CSng(ymax)

            Dim Xdiff As Double
            Dim Ydiff As Double
            Dim L2, R2, B2, T2 As Double
            Xdiff = R - L
            Ydiff = T - B
            L2 = -Xdiff / 2
            R2 = Xdiff / 2
            T2 = Ydiff / 2
            B2 = -Ydiff / 2
            L = CSng(L2)
            R = CSng(R2)
            T = CSng(T2)
            B = CSng(B2)

            If Xdiff / Ydiff > Wd2 / Hd2 Then
                T2 = (T + B) / 2 + Xdiff / Wd2 * Hd2 / 2
                B2 = (T + B) / 2 - Xdiff / Wd2 * Hd2 / 2
            Else
                R2 = (R + L) / 2 + Ydiff / Hd2 * Wd2 / 2
                L2 = (R + L) / 2 - Ydiff / Hd2 * Wd2 / 2
            End If
            L = CSng(L2)
            R = CSng(R2)
            T = CSng(T2)
            B = CSng(B2)
            Dim OrthoMatrix2 As SharpDX.Matrix = OrthoOffCenterRH(L, R, B, T, Configuration.ScreenNear, Configuration.ScreenDepth)
            m_ZoomFactor = CSng(CDbl(R - L) / rTarget2.Width)
            Graphics.D3D.DX = 0
            Graphics.D3D.DY = 0
            Graphics.D3D.SetProjectMatrix(OrthoMatrix2)
        End If
        m_ZoomFactorOriginal = m_ZoomFactor

    End Function
    ''' <summary>
    ''' Returns SharpDX's right-handed off-centre orthographic projection for the box from l..r,
    ''' b..t and near n to far f.
    ''' </summary>
    Public Function OrthoOffCenterRH(ByVal l As Single, ByVal r As Single, ByVal b As Single, ByVal t As Single, ByVal n As Single, ByVal f As Single) As SharpDX.Matrix
        Dim m11 As Single
        Dim m12 As Single
        Dim m13 As Single
        Dim m14 As Single
        Dim m21 As Single
        Dim m22 As Single
        Dim m23 As Single
        Dim m24 As Single
        Dim m31 As Single
        Dim m32 As Single
        Dim m33 As Single
        Dim m34 As Single
        Dim m41 As Single
        Dim m42 As Single
        Dim m43 As Single
        Dim m44 As Single
        m11 = 2 / (r - l)
        m12 = 0
        m13 = 0
        m14 = 0
        m21 = 0
        m22 = 2 / (t - b)
        m23 = 0
        m24 = 0
        m31 = 0
        m32 = 0
        m33 = 1 / (n - f)
        m34 = 0
        m41 = (l + r) / (l - r)
        m42 = (t + b) / (b - t)
        m43 = n / (n - f)
        m44 = 1
        Dim Matrix As New SharpDX.Matrix(m11, m12, m13, m14, m21, m22, m23, m24, m31, m32, m33, m34, m41, m42, m43, m44)
        Return SharpDX.Matrix.OrthoOffCenterRH(l, r, b, t, n, f)
    End Function
    ''' <summary>
    ''' Reports the current view limits through the ByRef arguments. The Boolean result is never
    ''' assigned, so it is always False.
    ''' </summary>
    Public Function GetPresentLimits(ByVal rTarget2 As Control, ByRef Xmax As Double, ByRef Xmin As Double, ByRef Ymax As Double, ByRef Ymin As Double) As Boolean

        Dim zoomX, xW, yW As Single

        Dim Wd As Single
        Dim Hd As Single
        Dim L, R, T, B As Single

        Wd = rTarget2.Width
        Hd = rTarget2.Height
        zoomX = m_ZoomFactor
        xW = Graphics.D3D.DX
        yW = Graphics.D3D.DY

        ' In perspective the limits are divided by the control size, so they are near-plane units,
        ' and T and B are not scaled by Hd/Wd. The orthographic limits are world units.
        If m_OrthoView = 0 AndAlso m_Perspective Then
            L = (-Wd / 2 * zoomX - xW * rTarget2.Width * zoomX) / (rTarget2.Width)
            R = (Wd / 2 * zoomX - xW * rTarget2.Width * zoomX) / (rTarget2.Width)
            T = (Hd / 2 * zoomX + yW * rTarget2.Height * zoomX) / (rTarget2.Height)
            B = (-Hd / 2 * zoomX + yW * rTarget2.Height * zoomX) / (rTarget2.Height)
            Xmin = L
            Xmax = R
            Ymin = B
            Ymax = T
        Else
            L = -Wd / 2 * zoomX - xW * rTarget2.Width * zoomX
            R = Wd / 2 * zoomX - xW * rTarget2.Width * zoomX
            T = Hd / 2 * zoomX + yW * rTarget2.Height * zoomX
            B = -Hd / 2 * zoomX + yW * rTarget2.Height * zoomX
            Xmin = L
            Xmax = R
            Ymin = B
            Ymax = T
        End If

    End Function
#Region "ButtonOperations"
    ''' <summary>
    ''' Clears both offsets and puts the camera back at its stored global position and focus. The
    ''' zoom becomes ScreenNear, which in the perspective formulas makes the near-plane width equal
    ''' to ScreenNear, a horizontal view of about 53.13 degrees. No matrix is rebuilt here; a
    ''' projection method must run next. The Boolean result is never assigned.
    ''' </summary>
    Friend Function PerformZoomAll() As Boolean
        Dim FocusGPnt As SharpDX.Vector3
        Dim positionGPnt As SharpDX.Vector3

        Graphics.D3D.DX = 0.0
        Graphics.D3D.DY = 0.0

        positionGPnt.X = Graphics.Camera.PositionXG
        positionGPnt.Y = Graphics.Camera.PositionYG
        positionGPnt.Z = Graphics.Camera.PositionZG
        FocusGPnt.X = Graphics.Camera.FocusXG
        FocusGPnt.Y = Graphics.Camera.FocusYG
        FocusGPnt.Z = Graphics.Camera.FocusZG

        Graphics.Camera.SetPosition(positionGPnt.X, positionGPnt.Y, positionGPnt.Z)
        Graphics.Camera.SetFocus(FocusGPnt.X, FocusGPnt.Y, FocusGPnt.Z)
        m_ZoomFactor = Configuration.ScreenNear
    End Function
    ''' <summary>
    ''' Orbits the camera around its focus at a fixed distance. The offset from the focus is turned
    ''' into an azimuth theta in the XY plane and an angle phi from +Z, both measured by
    ''' CalCulateAngle2. A drag across the full width turns theta by 2π and a drag across the full
    ''' height turns phi by π. For example, 100 px left on an 800 px control adds π/4.
    ''' </summary>
    Friend Function PerformDynamicRotation(ByVal picDX As Control, ByVal EX As Integer, ByVal EY As Integer, ByVal MouseDownX As Double, ByVal MouseDownY As Double) As Boolean
        Dim PrevPhiAngle As Double
        Dim DistOfPandF As Double
        Dim positionPnt As SharpDX.Vector3
        Dim FocusPnt As SharpDX.Vector3
        positionPnt = Graphics.Camera.GetPosition
        FocusPnt = Graphics.Camera.GetFocus
        DistOfPandF = Sqrt((positionPnt.X - FocusPnt.X) ^ 2 + (positionPnt.Y - FocusPnt.Y) ^ 2 + (positionPnt.Z - FocusPnt.Z) ^ 2)
        Dim ModelTetaAngle As Double
        Dim ModelPhiAngle As Double

        Dim XDiff As Double = positionPnt.X - FocusPnt.X
        Dim YDiff As Double = positionPnt.Y - FocusPnt.Y
        Dim ZDiff As Double = positionPnt.Z - FocusPnt.Z
        Dim XYDist2 As Double = Sqrt(XDiff ^ 2 + YDiff ^ 2)

        ModelPhiAngle = 0
        Try
            ModelPhiAngle = Math.Acos(ZDiff / DistOfPandF)
        Catch exc As Exception
            Dim tempexeption As Exception = exc
            ModelTetaAngle = ModelTetaAngle
        End Try

        PrevPhiAngle = ModelPhiAngle
        ModelTetaAngle = CalCulateAngle2(XDiff, YDiff)
        ' Passing ZDiff and the horizontal distance gives phi in 0..π, whose cosine is ZDiff over
        ' the distance. This matches the rebuild formulas below.
        ModelPhiAngle = CalCulateAngle2(ZDiff, XYDist2)
        PrevPhiAngle = ModelPhiAngle
        ModelTetaAngle += (MouseDownX - EX) / picDX.Width * PI * 2
        ModelPhiAngle -= (EY - MouseDownY) / picDX.Height * PI

        ' Because of the Abs on Sin, a negative phi gives the same position as its positive
        ' counterpart. Dragging past the +Z pole therefore bounces back instead of flipping the
        ' camera over.
        If ModelPhiAngle <= -PI Then
            ModelPhiAngle = -PrevPhiAngle
        End If
        If ModelPhiAngle >= PI Then
            ModelTetaAngle = ModelTetaAngle
        End If
        positionPnt.X = CSng(FocusPnt.X + DistOfPandF * ((Abs(Sin(ModelPhiAngle))) * (Cos(ModelTetaAngle))))
        positionPnt.Y = CSng(FocusPnt.Y + DistOfPandF * ((Abs(Sin(ModelPhiAngle))) * (Sin(ModelTetaAngle))))
        positionPnt.Z = CSng(FocusPnt.Z + DistOfPandF * (Cos(ModelPhiAngle)))
        Graphics.Camera.SetPosition(positionPnt.X, positionPnt.Y, positionPnt.Z)
        Graphics.Camera.SetFocus(FocusPnt.X, FocusPnt.Y, FocusPnt.Z)
    End Function
    ''' <summary>
    ''' Returns the angle of the vector (xDiff, yDiff) in 0..2π. For example, (1,1) gives π/4,
    ''' (-1,1) gives 3π/4, (-1,-1) gives 5π/4, (1,-1) gives 7π/4 and (0,-2) gives 3π/2.
    ''' </summary>
    Friend Shared Function CalCulateAngle2(ByVal xDiff As Double, ByVal yDiff As Double) As Double
        Dim Beta As Double
        Dim pi_l As Double = PI
        If xDiff = 0 Then
            If yDiff >= 0 Then
                Beta = pi_l / 2
            Else
                Beta = pi_l / 2 * 3
            End If
        End If

        ' This test runs after the xDiff test, so for (0,0) its result of 0 wins over π/2.
        If yDiff = 0 Then
            If xDiff >= 0 Then
                Beta = 0
            Else
                Beta = pi_l
            End If
        End If

        ' Atan alone gives only -π/2..π/2. The quadrant checks below rebuild the full angle from
        ' the signs.
        If xDiff <> 0 And yDiff <> 0 Then
            Beta = Math.Atan(yDiff / xDiff)
            If xDiff > 0 And yDiff > 0 Then 'First quadrant
                Beta = Math.Abs(Beta)
            End If
            If xDiff < 0 And yDiff > 0 Then 'Second quadrant 
                Beta = pi_l - Math.Abs(Beta)
            End If
            If xDiff < 0 And yDiff < 0 Then 'Third quadrant
                Beta = pi_l + Math.Abs(Beta)
            End If
            If xDiff > 0 And yDiff < 0 Then 'Foruth quadrant
                Beta = 2 * pi_l - Math.Abs(Beta)
            End If
        End If
        Return Beta
    End Function
    ''' <summary>
    ''' Moves the camera and its focus by the same horizontal offset, so the view direction is kept
    ''' and Z never changes. For example, with the camera at the origin looking at (10,0), DY = -5
    ''' moves both 5 units along +X, and DX = 3 moves both 3 units toward -Y, to the right.
    ''' </summary>
    Friend Function MoveFocus(ByVal DX As Double, ByVal DY As Double) As Boolean
        Dim DistOfPandF As Double
        Dim positionPnt As SharpDX.Vector3
        Dim FocusPnt As SharpDX.Vector3
        positionPnt = Graphics.Camera.GetPosition
        FocusPnt = Graphics.Camera.GetFocus
        Dim Xp, Yp As Double
        DistOfPandF = Sqrt((positionPnt.X - FocusPnt.X) ^ 2 + (positionPnt.Y - FocusPnt.Y) ^ 2)
        Xp = positionPnt.X
        Yp = positionPnt.Y
        positionPnt.X = CSng(positionPnt.X - ((FocusPnt.X - positionPnt.X) / DistOfPandF * DY) + (FocusPnt.Y - positionPnt.Y) / DistOfPandF * DX)
        ' Uses the saved Xp because positionPnt.X was already changed on the line above.
        positionPnt.Y = CSng(positionPnt.Y - ((FocusPnt.Y - positionPnt.Y) / DistOfPandF * DY) - (FocusPnt.X - Xp) / DistOfPandF * DX)
        FocusPnt.X = CSng(FocusPnt.X + (positionPnt.X - Xp))
        FocusPnt.Y = CSng(FocusPnt.Y + (positionPnt.Y - Yp))
        Graphics.Camera.SetPosition(positionPnt.X, positionPnt.Y, positionPnt.Z)
        Graphics.Camera.SetFocus(FocusPnt.X, FocusPnt.Y, FocusPnt.Z)
    End Function
    ''' <summary>
    ''' Shifts the camera and its focus in Z by -DY, so looking straight ahead stays straight ahead.
    ''' </summary>
    Friend Function MoveVertically(ByVal DY As Double) As Boolean
        Dim ZP As Double
        Dim positionPnt As SharpDX.Vector3
        Dim FocusPnt As SharpDX.Vector3
        positionPnt = Graphics.Camera.GetPosition
        FocusPnt = Graphics.Camera.GetFocus
        ZP = positionPnt.Z
        positionPnt.Z = CSng(positionPnt.Z - DY)
        FocusPnt.Z = CSng(FocusPnt.Z + (positionPnt.Z - ZP))
        Graphics.Camera.SetPosition(positionPnt.X, positionPnt.Y, positionPnt.Z)
        Graphics.Camera.SetFocus(FocusPnt.X, FocusPnt.Y, FocusPnt.Z)
    End Function
    ''' <summary>
    ''' Turns the focus around the camera in the XY plane by DX radians, keeping the horizontal
    ''' distance; positive is counter-clockwise seen from +Z. Z is untouched. If the focus lies
    ''' straight above or below, the focus is left where it is.
    ''' </summary>
    Friend Function Rotate(ByVal DX As Double) As Boolean

        Dim positionPnt As SharpDX.Vector3
        Dim FocusPnt As SharpDX.Vector3
        positionPnt = Graphics.Camera.GetPosition
        FocusPnt = Graphics.Camera.GetFocus
        Dim DistOfPandF As Double
        Dim PFTetaAngle As Double
        Dim VectorOfPtoF As SharpDX.Vector3
        VectorOfPtoF.X = -(positionPnt.X - FocusPnt.X)
        VectorOfPtoF.Y = -(positionPnt.Y - FocusPnt.Y)
        DistOfPandF = Sqrt((VectorOfPtoF.X) ^ 2 + (VectorOfPtoF.Y) ^ 2)
        PFTetaAngle = CalCulateAngle2(VectorOfPtoF.X, VectorOfPtoF.Y)
        PFTetaAngle += DX

        If DistOfPandF > 0 Then
            FocusPnt.X = CSng(positionPnt.X + DistOfPandF * (Cos(PFTetaAngle)))
            FocusPnt.Y = CSng(positionPnt.Y + DistOfPandF * (Sin(PFTetaAngle)))

        End If
        Graphics.Camera.SetPosition(positionPnt.X, positionPnt.Y, positionPnt.Z)
        Graphics.Camera.SetFocus(FocusPnt.X, FocusPnt.Y, FocusPnt.Z)
    End Function
    ''' <summary>
    ''' Copies the current render target into a new GPU texture of the configured size, writes it
    ''' to inFileName as a PNG image and returns that image. CopyResource needs matching
    ''' dimensions, a compatible format and the same sample count. The render target must
    ''' therefore be Configuration.Width by Configuration.Height, R8G8B8A8 and single-sampled.
    ''' </summary>
    Public Function SaveImage(ByVal inFileName As String) As Bitmap
        Dim texture As SharpDX.Direct3D11.Resource
        Dim RenderTargetView As SharpDX.Direct3D11.RenderTargetView = Graphics.D3D.RenderTargetView
        texture = RenderTargetView.Resource
        Dim description2 As New SharpDX.Direct3D11.Texture2DDescription

        description2.ArraySize = 1
        description2.BindFlags = SharpDX.Direct3D11.BindFlags.None
        description2.CpuAccessFlags = SharpDX.Direct3D11.CpuAccessFlags.None
        description2.Format = SharpDX.DXGI.Format.R8G8B8A8_UNorm
        description2.Width = Configuration.Width
        description2.Height = Configuration.Height
        description2.MipLevels = 1
        ' The Shared flag allows the texture to be opened by other devices.
        description2.OptionFlags = SharpDX.Direct3D11.ResourceOptionFlags.Shared
        description2.SampleDescription = New SharpDX.DXGI.SampleDescription(1, 0)
        description2.Usage = SharpDX.Direct3D11.ResourceUsage.Default
        Dim texture2D As New SharpDX.Direct3D11.Texture2D(Graphics.D3D.Device, description2)
        Graphics.D3D.DeviceContext.CopyResource(texture, texture2D)
        ' Encodes the copied texture as PNG through the device context and writes it to
        ' inFileName.
        SharpDX.Direct3D11.Resource.ToFile(Graphics.D3D.DeviceContext, texture2D, SharpDX.Direct3D11.ImageFileFormat.Png, inFileName)
        texture2D.Dispose()
        ' Image.FromFile keeps the file locked until the image is disposed. Copying it into a new
        ' Bitmap lets Using release the file while the caller keeps the pixels.
        Using image As Image = Image.FromFile(inFileName)
            Return New Bitmap(image)
        End Using
    End Function
#End Region
    Public Sub Run(ByRef inString() As String)

        ' Initialize and Run the System object.
        Me.Initialize(inString)

        ' Handlers are added after Initialize because InitializeWindows creates MainForm there.
        ' The form is then shown, and the loop renders a frame and then pumps messages until
        ' FormClosed sets isFormClosed.
        ' Escape makes Frame return False, Exit closes the form, and that ends the loop.
        AddHandler MainForm.KeyDown, AddressOf HandleKeyDown
        AddHandler MainForm.KeyUp, AddressOf HandleKeyUp
        AddHandler MainForm.FormClosed, AddressOf Me.FormClosed
        AddHandler MainForm.MouseEnter, AddressOf Me.FormMouseEnter
        AddHandler MainForm.MouseLeave, AddressOf Me.FormMouseLeave
        AddHandler MainForm.MouseDown, AddressOf Me.FormMouseDown
        AddHandler MainForm.MouseMove, AddressOf Me.FormMouseMove
        AddHandler MainForm.MouseUp, AddressOf Me.FormMouseUp
        AddHandler MainForm.MouseDoubleClick, AddressOf Me.FormMouseDoubleClick
        AddHandler MainForm.MouseWheel, AddressOf Me.FormMouseWheel
        AddHandler MainForm.Resize, AddressOf Me.FormResize
        AddHandler MainForm.ResizeBegin, AddressOf Me.FormResizeBegin
        AddHandler MainForm.ResizeEnd, AddressOf Me.FormResizeEnd
        MainForm.Show()

        While Not isFormClosed
            MainLoop()
            Application.DoEvents()
        End While

    End Sub
    ''' <summary>
    ''' Only initializes for the picture box; no loop runs and no handlers are attached. The host
    ''' must drive frames through RenderFrame and set Enabled, since this path never sets it to
    ''' True.
    ''' </summary>
    Public Sub Run(ByRef InPictureBox As PictureBox, ByRef instring() As String)
        ' Initialize and Run the System object.
        Me.Initialize(InPictureBox, instring)
    End Sub
    ''' <summary>
    ''' Unlike Initialize(inString), this does not call InitializeWindows. The mouse and zoom
    ''' methods read MainPicture only after InitializeWindows(PictureBox) has set UsingPictureBox.
    ''' </summary>
    Public Function Initialize(ByRef InPictureBox As PictureBox, ByRef instring() As String) As Boolean
        ' Create the configuration object
        If Configuration Is Nothing Then
            Configuration = New SystemConfiguration
        End If
        If Input Is Nothing Then
            ' Create the input object.  This object will be used to handle reading the keyboard input from the user.
            Input = New Inputs.Input
            ' Initialize the input object.
            Input.Initialize()
        End If

        ' Create the graphics object.  This object will handle rendering all the graphics for this application.
        If Graphics Is Nothing Then
            Graphics = New Graphics.Graphics(Me)
            If Graphics.Initialize(Configuration, InPictureBox.Handle, instring) = False Then
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Closing the form raises FormClosed, which ends the Run loop, but only when Run attached that
    ''' handler.
    ''' </summary>
    Private Sub [Exit]()
        ' Quit the application.
        If MainForm IsNot Nothing Then
            MainForm.Close()
        End If
    End Sub
    ''' <summary>
    ''' With no Input object the frame is skipped and True is returned, so the loop keeps running.
    ''' Escape returns False before any drawing. Otherwise the GDI+ text is drawn after the
    ''' renderer's frame, so it appears above the scene.
    ''' </summary>
    Private Function Frame() As Boolean
        Dim result As Boolean

        ' Check if the user pressed escape and wants to exit the application.
        If Input Is Nothing Then
            Return True
        End If
        If Input.IsKeyDown(Keys.Escape) Then
            Return False
        End If

        ' Do the frame processing for the graphics object.
        result = Graphics.Frame()
        Graphics.DrawTextGDIPlus2()
        Return result
    End Function
    Private Function FrameBlank() As Boolean

        FrameBlank = Graphics.FrameBlank()
    End Function
    ''' <summary>
    ''' DoWindows False lets a picture-box host keep its windows while the renderer and input are
    ''' released. The forced collection then waits for finalizers, so the SharpDX objects are
    ''' released before this returns.
    ''' </summary>
    Public Sub Shutdown(ByVal DoWindows As Boolean)
        If Graphics IsNot Nothing Then
            Graphics.Shutdown()
            Graphics = Nothing
        End If

        If Input IsNot Nothing Then
            Input = Nothing
        End If

        ' Shutdown the window.
        If DoWindows = True Then
            ShutdownWindows()
        End If
        ' Suggest releasing of resources
        GC.Collect()
        ' Wait for the resources to be released.
        GC.WaitForPendingFinalizers()

    End Sub
    ''' <summary>
    ''' Clears renderer resources but keeps the renderer and input, then collects the same way
    ''' Shutdown does.
    ''' </summary>
    Public Sub Clear()
        ' release the resources
        If Graphics IsNot Nothing Then
            Graphics.Clear()
        End If
        ' Suggest releasing of resources
        GC.Collect()
        ' Wait for the resources to be released.
        GC.WaitForPendingFinalizers()
    End Sub
    ''' <summary>
    ''' Same as Shutdown(True), without the forced collection.
    ''' </summary>
    Public Sub Shutdown()
        If Graphics IsNot Nothing Then
            Graphics.Shutdown()
            Graphics = Nothing
        End If

        If Input IsNot Nothing Then
            Input = Nothing
        End If

        ' Shutdown the window.
        ShutdownWindows()
    End Sub
    ''' <summary>
    ''' Disposes the light and texture dialogs and the main form, then drops every reference so
    ''' Initialize can build new ones.
    ''' </summary>
    Private Sub ShutdownWindows()
        If m_LightForm IsNot Nothing Then
            m_LightForm.Dispose()
        End If
        If m_TextureForm IsNot Nothing Then
            m_TextureForm.Dispose()
        End If
        ' Release the window handle.
        If MainForm IsNot Nothing Then
            MainForm.Dispose()
        End If
        m_TextureForm = Nothing
        m_LightForm = Nothing
        MainForm = Nothing
        ' Release the application handle.
        ApplicationHandle = Nothing

    End Sub
    ''' <summary>
    ''' MemberwiseClone is shallow, so the copy shares the same Graphics, Input, configuration and
    ''' forms as the original.
    ''' </summary>
    Public Function Clone() As Object Implements Global.System.ICloneable.Clone
        Return Me.MemberwiseClone

    End Function
    ''' <summary>
    ''' L toggles the light dialog. A hidden one is shown again, and if Show throws, a new one is
    ''' created instead. A visible one is closed, disposed and dropped. T toggles the texture
    ''' dialog.
    ''' </summary>
    Private Sub HandleKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.L
                If m_LightForm Is Nothing Then
                    m_LightForm = New LightForm
                    m_LightForm.sys = Me
                    m_LightForm.Show()
                Else
                    If Not m_LightForm.Visible Then
                        Try
                            m_LightForm.Show()
                        Catch ex As Exception
                            m_LightForm = New LightForm
                            m_LightForm.sys = Me
                            m_LightForm.Show()
                        End Try
                    Else
                        m_LightForm.Close()
                        m_LightForm.Dispose()
                        m_LightForm = Nothing
                    End If
                End If
            Case Keys.T
                ' Closing a shown modeless form disposes it, so a closed dialog is made anew.
                If m_TextureForm Is Nothing OrElse m_TextureForm.IsDisposed Then
                    m_TextureForm = New TextureForm
                    m_TextureForm.sys = Me
                    m_TextureForm.Show()
                Else
                    m_TextureForm.Close()
                End If
        End Select
        ' Forwarded after the dialog handling, so Input also sees L and T as pressed.
        KeyDown(e)
    End Sub
    Private Sub HandleKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        KeyUp(e)
    End Sub
    Private Sub HandleResize(ByVal sender As Object, ByVal e As EventArgs)
        Dim state As FormWindowState = MainForm.WindowState
    End Sub

    ''' <summary>
    ''' Subclasses can override this to intercept keys. The base version needs Input to exist, which
    ''' Initialize guarantees before Run attaches the handler.
    ''' </summary>
    Protected Overridable Sub KeyDown(ByVal e As KeyEventArgs)
        Input.KeyDown(e.KeyCode)
    End Sub

    Protected Overridable Sub KeyUp(ByVal e As KeyEventArgs)
        Input.KeyUp(e.KeyCode)
    End Sub
End Class


End Namespace
