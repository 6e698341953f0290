#Region " Usings "

Imports SharpDX.Direct3D

#End Region 'Usings

Namespace DX11.Graphics
    ''' <summary>
    ''' Textured points: a Model whose vertices are drawn as a point list. Graphics draws them with
    ''' the light shader.
    ''' </summary>
    Public Class Points
        Inherits Model

        Protected Overrides ReadOnly Property Topology() As PrimitiveTopology
            Get
                Return PrimitiveTopology.PointList
            End Get
        End Property

    End Class
End Namespace
