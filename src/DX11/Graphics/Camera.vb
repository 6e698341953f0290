#Region " Usings "

Imports SharpDX

#End Region 'Usings

Namespace DX11.Graphics
    ''' <summary>
    ''' Looks from a position at a focus point in the Z-up world. Render builds the view matrix and
    ''' the light direction, RenderReflection the view mirrored in a horizontal plane.
    ''' SetZoomAllFocusAndPosition keeps the current view as the home view of PerformZoomAll.
    ''' </summary>
    Public Class Camera

#Region " Fields "

        Private m_PositionX, m_PositionY, m_PositionZ As Single
        Private m_FocusX, m_FocusY, m_FocusZ As Single
        Private m_PositionXG, m_PositionYG, m_PositionZG As Single
        Private m_FocusXG, m_FocusYG, m_FocusZG As Single
        Private m_ViewMatrix As Matrix
        Private m_ReflectionViewMatrix As Matrix
        Private m_LightDirection As Vector3

#End Region 'Fields

#Region " Properties "

        Public ReadOnly Property PositionX() As Single
            Get
                Return m_PositionX
            End Get
        End Property
        Public ReadOnly Property PositionY() As Single
            Get
                Return m_PositionY
            End Get
        End Property
        Public ReadOnly Property PositionZ() As Single
            Get
                Return m_PositionZ
            End Get
        End Property
        Public ReadOnly Property FocusX() As Single
            Get
                Return m_FocusX
            End Get
        End Property
        Public ReadOnly Property FocusY() As Single
            Get
                Return m_FocusY
            End Get
        End Property
        Public ReadOnly Property FocusZ() As Single
            Get
                Return m_FocusZ
            End Get
        End Property

        ''' <summary>
        ''' The home view stored by SetZoomAllFocusAndPosition.
        ''' </summary>
        Public ReadOnly Property PositionXG() As Single
            Get
                Return m_PositionXG
            End Get
        End Property
        Public ReadOnly Property PositionYG() As Single
            Get
                Return m_PositionYG
            End Get
        End Property
        Public ReadOnly Property PositionZG() As Single
            Get
                Return m_PositionZG
            End Get
        End Property
        Public ReadOnly Property FocusXG() As Single
            Get
                Return m_FocusXG
            End Get
        End Property
        Public ReadOnly Property FocusYG() As Single
            Get
                Return m_FocusYG
            End Get
        End Property
        Public ReadOnly Property FocusZG() As Single
            Get
                Return m_FocusZG
            End Get
        End Property

        Public Property ViewMatrix() As Matrix
            Get
                Return m_ViewMatrix
            End Get
            Private Set(value As Matrix)
                m_ViewMatrix = value
            End Set
        End Property
        Public Property ReflectionViewMatrix() As Matrix
            Get
                Return m_ReflectionViewMatrix
            End Get
            Private Set(value As Matrix)
                m_ReflectionViewMatrix = value
            End Set
        End Property

        ''' <summary>
        ''' The unit vector from the position to the focus, set by Render.
        ''' </summary>
        Public Property LightDirection() As Vector3
            Get
                Return m_LightDirection
            End Get
            Private Set(value As Vector3)
                m_LightDirection = value
            End Set
        End Property

#End Region 'Properties

#Region " Methods "

        Public Sub SetPosition(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            m_PositionX = x
            m_PositionY = y
            m_PositionZ = z
        End Sub
        Public Sub SetFocus(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            m_FocusX = x
            m_FocusY = y
            m_FocusZ = z
        End Sub
        Public Function GetPosition() As Vector3
            Return New Vector3(m_PositionX, m_PositionY, m_PositionZ)
        End Function
        Public Function GetFocus() As Vector3
            Return New Vector3(m_FocusX, m_FocusY, m_FocusZ)
        End Function

        Public Sub SetZoomAllFocusAndPosition()
            m_PositionXG = m_PositionX
            m_PositionYG = m_PositionY
            m_PositionZG = m_PositionZ
            m_FocusXG = m_FocusX
            m_FocusYG = m_FocusY
            m_FocusZG = m_FocusZ
        End Sub

        ''' <summary>
        ''' Builds a right-handed look-at view from the position to the focus.
        ''' </summary>
        Public Sub Render()
            Dim position As Vector3 = GetPosition()
            Dim focus As Vector3 = GetFocus()
            ViewMatrix = Matrix.LookAtRH(position, focus, UpDirection(position, focus))
            LightDirection = Vector3.Normalize(focus - position)
        End Sub

        ''' <summary>
        ''' Mirrors position and focus in the plane z = height and looks between the mirrored
        ''' points, for the reflection pass.
        ''' </summary>
        Public Sub RenderReflection(ByVal height As Single)
            Dim position As New Vector3(m_PositionX, m_PositionY, 2 * height - m_PositionZ)
            Dim focus As New Vector3(m_FocusX, m_FocusY, 2 * height - m_FocusZ)
            ReflectionViewMatrix = Matrix.LookAtRH(position, focus, UpDirection(position, focus))
        End Sub

        Public Function GetReflectionViewMatrix() As Matrix
            Return ReflectionViewMatrix
        End Function

        ''' <summary>
        ''' Up is +Z; a view that runs along Z, such as the default from (0, 0, -10) to (0, 0, 1),
        ''' is parallel to it and takes +Y instead.
        ''' </summary>
        Private Shared Function UpDirection(ByVal position As Vector3, ByVal focus As Vector3) As Vector3
            If Math.Abs(focus.X - position.X) < MathUtil.ZeroTolerance AndAlso Math.Abs(focus.Y - position.Y) < MathUtil.ZeroTolerance Then
                Return Vector3.UnitY
            End If
            Return Vector3.UnitZ
        End Function

#End Region 'Methods

    End Class
End Namespace
