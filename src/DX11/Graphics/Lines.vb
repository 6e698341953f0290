#Region " Usings "

Imports SharpDX.Direct3D

#End Region 'Usings

Namespace DX11.Graphics
    ''' <summary>
    ''' Coloured lines: UnShaddedAreas whose vertices are drawn as a line list, each two vertices
    ''' one line. Graphics draws them with the color shader.
    ''' </summary>
    Public Class Lines
        Inherits UnShaddedAreas

        Protected Overrides ReadOnly Property Topology() As PrimitiveTopology
            Get
                Return PrimitiveTopology.LineList
            End Get
        End Property

    End Class
End Namespace
