#Region " Usings "

Imports System.Globalization
Imports System.IO
Imports SharpDX
Imports SharpDX.Direct3D
Imports SharpDX.Direct3D11
Imports SharpDX.DXGI
Imports ZENLELIX.ZenvoTia.DX11.System

#End Region 'Usings

Namespace DX11.Graphics
    ''' <summary>
    ''' Holds one textured model's vertices in a vertex buffer and an index buffer, drawn as a
    ''' triangle list. Call Initialize before Render, and Shutdown or Dispose to release the
    ''' buffers and the texture.
    ''' </summary>
    Public Class Model
        Implements IDisposable

#Region " Fields "

        Private m_VertexBuffer As SharpDX.Direct3D11.Buffer
        Private m_IndexBuffer As SharpDX.Direct3D11.Buffer
        Private m_IndexCount As Integer
        Private m_ModelObject() As ModelFormat
        ' The texture exists from construction on, so an empty model still has one to hand on.
        Private m_Texture As New Texture()

#End Region 'Fields

#Region " Properties "

        Public Property IndexCount() As Integer
            Get
                Return m_IndexCount
            End Get
            Private Set(value As Integer)
                m_IndexCount = value
            End Set
        End Property
        Public ReadOnly Property Texture() As Texture
            Get
                Return m_Texture
            End Get
        End Property

        ''' <summary>
        ''' How Render has the vertices drawn.
        ''' </summary>
        Protected Overridable ReadOnly Property Topology() As PrimitiveTopology
            Get
                Return PrimitiveTopology.TriangleList
            End Get
        End Property

#End Region 'Properties

#Region " Methods "

#Region " Public "

        ''' <summary>
        ''' Takes the vertices as given, and the bitmap as texture when one is given, else the
        ''' texture file under DataFilePath.
        ''' </summary>
        Public Function Initialize(ByVal device As Device, ByVal inModel As ModelFormat(), ByVal textureFileName As String, ByVal inBMP As Global.System.Drawing.Bitmap) As Boolean
            m_ModelObject = inModel
            ' Every vertex is drawn once in order.
            IndexCount = UBound(inModel) + 1

            If Not InitializeBuffers(device) Then
                Return False
            End If
            Return m_Texture.Initialize(device, SystemConfiguration.DataFilePath & textureFileName, inBMP)
        End Function

        ''' <summary>
        ''' Loads the vertices from a model file under ModelFilePath and the texture file under
        ''' DataFilePath.
        ''' </summary>
        Public Function Initialize(ByVal device As Device, ByVal modelFormatFilename As String, ByVal textureFileName As String) As Boolean
            If Not LoadModel(modelFormatFilename) Then
                Return False
            End If
            If Not InitializeBuffers(device) Then
                Return False
            End If
            Return m_Texture.Initialize(device, SystemConfiguration.DataFilePath & textureFileName, Nothing)
        End Function

        Public Sub Render(ByVal deviceContext As DeviceContext)
            deviceContext.InputAssembler.SetVertexBuffers(0, New VertexBufferBinding(m_VertexBuffer, Utilities.SizeOf(Of LightShader.Vertex)(), 0))
            deviceContext.InputAssembler.SetIndexBuffer(m_IndexBuffer, Format.R32_UInt, 0)
            deviceContext.InputAssembler.PrimitiveTopology = Topology
        End Sub

        Public Sub Shutdown()
            Release(m_IndexBuffer)
            Release(m_VertexBuffer)
            m_Texture.Shutdown()
            m_ModelObject = Nothing
        End Sub

#End Region 'Public

#Region " Private "

        ''' <summary>
        ''' The file holds "Vertex Count: N", a blank line, "Data:" and a blank line, then one
        ''' vertex a line: x y z tu tv nx ny nz, with a point as decimal separator. A count that is
        ''' not a number, a short line or a missing file gives False.
        ''' </summary>
        Private Function LoadModel(ByVal modelFormatFilename As String) As Boolean
            Try
                Dim fileLines As List(Of String) = File.ReadLines(SystemConfiguration.ModelFilePath & modelFormatFilename).ToList
                IndexCount = Int32.Parse(fileLines(0).Split(":"c)(1).Trim)
                ReDim m_ModelObject(IndexCount - 1)
                For i As Integer = 0 To IndexCount - 1
                    Dim values As Single() = Array.ConvertAll(fileLines(4 + i).Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries),
                                                              Function(value) Single.Parse(value, CultureInfo.InvariantCulture))
                    With m_ModelObject(i)
                        .x = values(0)
                        .y = values(1)
                        .z = values(2)
                        .tu = values(3)
                        .tv = values(4)
                        .nx = values(5)
                        .ny = values(6)
                        .nz = values(7)
                    End With
                Next
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Function InitializeBuffers(ByVal device As Device) As Boolean
            Try
                Dim vertices(IndexCount - 1) As LightShader.Vertex
                Dim indices(IndexCount - 1) As Integer
                For i As Integer = 0 To IndexCount - 1
                    With m_ModelObject(i)
                        vertices(i).position = New Vector3(.x, .y, .z)
                        vertices(i).texture = New Vector2(.tu, .tv)
                        vertices(i).normal = New Vector3(.nx, .ny, .nz)
                    End With
                    indices(i) = i
                Next
                m_VertexBuffer = SharpDX.Direct3D11.Buffer.Create(device, BindFlags.VertexBuffer, vertices)
                m_IndexBuffer = SharpDX.Direct3D11.Buffer.Create(device, BindFlags.IndexBuffer, indices)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

#End Region 'Private

#Region " Interfaces "

        Public Sub Dispose() Implements IDisposable.Dispose
            Shutdown()
        End Sub

#End Region 'Interfaces

#End Region 'Methods

#Region " Structures "

        ''' <summary>
        ''' Position, texture coordinate and normal of one vertex.
        ''' </summary>
        Public Structure ModelFormat
            Public x, y, z As Single
            Public tu, tv As Single
            Public nx, ny, nz As Single
        End Structure

#End Region 'Structures

    End Class
End Namespace
