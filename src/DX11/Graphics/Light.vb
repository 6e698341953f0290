#Region " Usings "

Imports SharpDX

#End Region 'Usings

Namespace DX11.Graphics
    ''' <summary>
    ''' Colours, direction and specular power of one light. The colours hold red, green, blue and
    ''' alpha in X, Y, Z and W. Cutoff and exponent shape the cone of a spot light.
    ''' </summary>
    Public Class Light

#Region " Fields "

        ''' <summary>
        ''' Each colour is stored exactly as given, and nothing clamps the components to the 0 to 1
        ''' range.
        ''' </summary>
        Private m_AmbientColor As Vector4
        Private m_DiffuseColor As Vector4
        Private m_SpecularColor As Vector4
        ''' <summary>
        ''' The direction is kept as given and is not normalized; for example, SetDirection(0, 0,
        ''' -2) keeps a vector of length 2.
        ''' </summary>
        Private m_Direction As Vector3
        ''' <summary>
        ''' The specular power is stored without checks, so zero or negative values are accepted as
        ''' they are.
        ''' </summary>
        Private m_SpecularPower As Single
        ''' <summary>
        ''' Only SetCutoff and setExponent write these two fields, and no property here returns
        ''' them.
        ''' </summary>
        Private m_Cutoff As Single
        Private m_Exponent As Single

#End Region 'Fields

#Region " Properties "

        ''' <summary>
        ''' Vector4 and Vector3 are structures, so each getter hands out a copy. Changing that copy
        ''' leaves the light as it was; only the Set methods change it.
        ''' </summary>
        Public ReadOnly Property AmbientColor() As Vector4
            Get
                Return m_AmbientColor
            End Get
        End Property
        Public ReadOnly Property DiffuseColor() As Vector4
            Get
                Return m_DiffuseColor
            End Get
        End Property
        Public ReadOnly Property SpecularColor() As Vector4
            Get
                Return m_SpecularColor
            End Get
        End Property
        Public ReadOnly Property Direction() As Vector3
            Get
                Return m_Direction
            End Get
        End Property
        Public ReadOnly Property SpecularPower() As Single
            Get
                Return m_SpecularPower
            End Get
        End Property

#End Region 'Properties

#Region " Methods "

        ''' <summary>
        ''' Each setter builds a new vector and replaces all of its components at once, so no partly
        ''' updated colour is ever stored.
        ''' </summary>
        Public Sub SetAmbientColor(ByVal red As Single, ByVal green As Single, ByVal blue As Single, ByVal alpha As Single)
            m_AmbientColor = New Vector4(red, green, blue, alpha)
        End Sub
        Public Sub SetDiffuseColor(ByVal red As Single, ByVal green As Single, ByVal blue As Single, ByVal alpha As Single)
            m_DiffuseColor = New Vector4(red, green, blue, alpha)
        End Sub
        Public Sub SetSpecularColor(ByVal red As Single, ByVal green As Single, ByVal blue As Single, ByVal alpha As Single)
            m_SpecularColor = New Vector4(red, green, blue, alpha)
        End Sub
        Public Sub SetDirection(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            m_Direction = New Vector3(x, y, z)
        End Sub
        Public Sub SetSpecularPower(ByVal power As Single)
            m_SpecularPower = power
        End Sub
        Public Sub SetCutoff(ByVal cutoff As Single)
            m_Cutoff = cutoff
        End Sub
        Public Sub setExponent(ByVal exponent As Single)
            m_Exponent = exponent
        End Sub

#End Region 'Methods

    End Class
End Namespace
