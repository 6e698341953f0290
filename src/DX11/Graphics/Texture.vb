#Region " Usings "

Imports System.Drawing.Imaging
Imports SharpDX
Imports SharpDX.Direct3D11
Imports SharpDX.DXGI

#End Region 'Usings

Namespace DX11.Graphics
    ''' <summary>
    ''' The shader resource view of one texture, made from a file or from a bitmap. Model and Points
    ''' hand TextureResource to the shaders; Shutdown releases it.
    ''' </summary>
    Public Class Texture

#Region " Fields "

        Private m_TextureResource As ShaderResourceView

#End Region 'Fields

#Region " Properties "

        ''' <summary>
        ''' Nothing until Initialize succeeds.
        ''' </summary>
        Public Property TextureResource() As ShaderResourceView
            Get
                Return m_TextureResource
            End Get
            Private Set(value As ShaderResourceView)
                m_TextureResource = value
            End Set
        End Property

#End Region 'Properties

#Region " Methods "

        ''' <summary>
        ''' A given bitmap wins; otherwise the texture file is loaded. Returns False when neither
        ''' loads.
        ''' </summary>
        Public Function Initialize(ByVal device As Device, ByVal fileName As String, ByVal inBMP As Global.System.Drawing.Bitmap) As Boolean
            Try
                If inBMP Is Nothing Then
                    TextureResource = ShaderResourceView.FromFile(device, fileName)
                Else
                    TextureResource = FromBitmap(device, inBMP)
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Copies the bitmap's pixels into a texture. Format32bppArgb keeps each pixel as blue,
        ''' green, red and alpha bytes, which is B8G8R8A8.
        ''' </summary>
        Private Shared Function FromBitmap(ByVal device As Device, ByVal inBMP As Global.System.Drawing.Bitmap) As ShaderResourceView
            Dim bits As BitmapData = inBMP.LockBits(New Global.System.Drawing.Rectangle(0, 0, inBMP.Width, inBMP.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Try
                Dim textureDesc As New Texture2DDescription()
                textureDesc.Width = inBMP.Width
                textureDesc.Height = inBMP.Height
                textureDesc.MipLevels = 1
                textureDesc.ArraySize = 1
                textureDesc.Format = Format.B8G8R8A8_UNorm
                textureDesc.SampleDescription = New SampleDescription(1, 0)
                textureDesc.Usage = ResourceUsage.Default
                textureDesc.BindFlags = BindFlags.ShaderResource
                textureDesc.CpuAccessFlags = CpuAccessFlags.None
                textureDesc.OptionFlags = ResourceOptionFlags.None
                Using texture As New Texture2D(device, textureDesc, New DataRectangle(bits.Scan0, bits.Stride))
                    Return New ShaderResourceView(device, texture)
                End Using
            Finally
                inBMP.UnlockBits(bits)
            End Try
        End Function

        Public Sub Shutdown()
            Release(m_TextureResource)
        End Sub

#End Region 'Methods

    End Class
End Namespace
