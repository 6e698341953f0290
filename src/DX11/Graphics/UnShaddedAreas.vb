#Region " Usings "

Imports System
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Windows.Forms
Imports ZENLELIX.ZenvoTia.DX11.System
Imports SharpDX
Imports SharpDX.Direct3D
Imports SharpDX.Direct3D11
Imports SharpDX.DXGI
Imports SharpDX.Windows
Imports System.Drawing

#End Region 'Usings

Namespace DX11.Graphics
	''' <summary>
	''' Holds one model's vertices in a vertex buffer and an index buffer. Call Initialize before
	''' Render, and Shutdown or Dispose to release the buffers.
	''' </summary>
	Public Class UnShaddedAreas
        Implements ICloneable
        Implements IDisposable

#Region " Fields "

        Private m_VertexBuffer As SharpDX.Direct3D11.Buffer
		Private m_IndexBuffer As SharpDX.Direct3D11.Buffer
		Private m_VertexCount As Integer
		Private m_IndexCount As Integer
		Private m_ModelObject() As ModelFormat

#End Region 'Fields

#Region " Properties "

        Private Property VertexBuffer() As SharpDX.Direct3D11.Buffer
            Get
                Return m_VertexBuffer
            End Get
           Set(value As SharpDX.Direct3D11.Buffer)
                m_VertexBuffer = Value
            End Set
        End Property
        Private Property IndexBuffer() As SharpDX.Direct3D11.Buffer
            Get
                Return m_IndexBuffer
            End Get
            Set(value As SharpDX.Direct3D11.Buffer)
                m_IndexBuffer = Value
            End Set
        End Property
        Friend Property VertexCount() As Integer
            Get
                Return m_VertexCount
            End Get
            Set(value As Integer)
                m_VertexCount = Value
            End Set
        End Property
        Public Property IndexCount() As Integer
            Get
                Return m_IndexCount
            End Get
            Private Set(value As Integer)
                m_IndexCount = Value
            End Set
        End Property
        ''' <summary>
        ''' How Render has the vertices drawn.
        ''' </summary>
        Protected Overridable ReadOnly Property Topology() As PrimitiveTopology
            Get
                Return PrimitiveTopology.TriangleList
            End Get
        End Property
        Public Property ModelObject As ModelFormat()
            Get
                Return m_ModelObject
            End Get
            Private Set(value As ModelFormat())
                m_ModelObject = Value
            End Set
        End Property

#End Region 'Properties

#Region " Methods "

#Region " Public "

#Region " Constructors/Destructors "

        Public Sub New()
		End Sub

#End Region 'Constructors/Destructors

#Region " Functions "

		''' <summary>
		''' Positions are used exactly as passed in, without the times-100 scaling that the file
		''' overload applies.
		''' </summary>
		Public Function Initialize(ByVal device As SharpDX.Direct3D11.Device, ByVal inModel As ModelFormat(), ByVal textureFileName As String, ByVal inBMP As Drawing.Bitmap) As Boolean
			ModelObject = inModel
			' UBound plus one is the array length, so six vertices give a VertexCount of 6.
			VertexCount = UBound(inModel) + 1
			' Every vertex is drawn once in order. With a triangle list, each three consecutive
			' vertices form one triangle.
			IndexCount = VertexCount

			'Initialize the vertex and index buffers that hold the geometry for the triangle.
			If (InitializeBuffers(device) = False) Then
				Return False
			End If

			'Load the texture for this model
			If (LoadTexture(device, textureFileName, inBMP) = False) Then
				Return False
			End If

			Return True
		End Function
        ''' <summary>
        ''' Loads positions from a file under ModelFilePath and scales them by 100.
        ''' </summary>
        Public Function Initialize(ByVal device As SharpDX.Direct3D11.Device, ByVal modelFormatFilename As String, ByVal textureFileName As String) As Boolean
            If (Not LoadModel(modelFormatFilename)) Then
                Return False
            End If

            'Initialize the vertex and index buffers that hold the geometry for this model.
            If (Not InitializeBuffers(device)) Then
                Return False
            End If

            'Load the texture for this model
            If (Not LoadTexture(device, textureFileName, Nothing)) Then
                Return False
            End If

            Return True
        End Function
        Private Function LoadModel(ByVal modelFormatFilename As String) As Boolean
            ' Plain concatenation adds no path separator between the folder and the file name.
            modelFormatFilename = SystemConfiguration.ModelFilePath & modelFormatFilename

            Try
                'Read in the entire file in one string and break the lines up into an array of strings, one index is one line.
                Dim fileLines As List(Of String) = File.ReadLines(modelFormatFilename).ToList

                'The numvertices title will always be at the 0 spot, with the number inside it.
                Dim NumberOfVertices As String = fileLines(0).Split(":"c)(1).Trim
                ' A non-numeric count throws, and the Catch turns that into False.
                VertexCount = Int32.Parse(NumberOfVertices)
                IndexCount = VertexCount

                'Create a model format array that will hold all of the information taken from the file.
                ReDim ModelObject(VertexCount - 1)

                'Now read in the data from the model format file into the model object
                ' Starting at 4 because the information before that is not needed from the file.
                'Also shortening to just the number of vertices in the file in case the text file being read in has a bunch of information after the vertices that aren't meant to be read. 
                '		Shortened to the length of the file so as not to pull extra information form the file beginning in places that are not vertices.
                Dim i As Integer = 4
                While i < fileLines.Count AndAlso i < 4 + VertexCount
                    ' Dropping empty entries allows several spaces between columns. A line with
                    ' fewer than three values throws.
                    Dim values As String() = fileLines(i).Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                    ModelObject(i - 4) = New ModelFormat()
                    With ModelObject(i - 4)
                        ' Values are read with a decimal point, whatever the culture. A file value
                        ' of 0.25 becomes 25.
                        .x = Single.Parse(values(0), Globalization.CultureInfo.InvariantCulture) * 100
                        .y = Single.Parse(values(1), Globalization.CultureInfo.InvariantCulture) * 100
                        .z = Single.Parse(values(2), Globalization.CultureInfo.InvariantCulture) * 100
                        .clr = New Color4(.clr.Red, .clr.Green, .clr.Blue, .clr.Alpha)
                    End With
                    i += 1
                End While
                Return True
            Catch ex As Exception
                ' Any read or parse failure lands here, and ModelObject may already be partly
                ' filled.
                Return False
            End Try
        End Function
        Private Function LoadTexture(ByVal device As SharpDX.Direct3D11.Device, ByVal textureFileName As String, ByVal inBMP As Drawing.Bitmap) As Boolean
            textureFileName = SystemConfiguration.DataFilePath + textureFileName
            Return True
        End Function

#End Region 'Functions

		Public Sub Shutdown()
			' Release the vertex and index buffers.
			ShutdownBuffers()

			' Release the model data.
			ReleaseModel()
		End Sub
		Public Sub Render(ByVal deviceContext As DeviceContext)
			' Put the vertex and index buffers on the graphics pipeline to prepare them for drawing.
			RenderBuffers(deviceContext)

		End Sub

#End Region 'Public

#Region " Private "

#Region " Functions "

		Private Function InitializeBuffers(ByVal device As SharpDX.Direct3D11.Device) As Boolean
			Try
				' Create an array of vertices of the type defined in the vertex shader.
				Dim vertices(VertexCount - 1) As ColorShader.Vertex

				' Create the index array.
				Dim indices(IndexCount - 1) As Integer

				'Load the vertex array and index array with data.
				For i As Integer = 0 To VertexCount - 1
					vertices(i) = New ColorShader.Vertex()
					With vertices(i)
						.position = New Vector3(ModelObject(i).x, ModelObject(i).y, ModelObject(i).z)
						.color = New Vector4(ModelObject(i).clr.Red, ModelObject(i).clr.Green, ModelObject(i).clr.Blue, ModelObject(i).clr.Alpha)
					End With
					' Index i points at vertex i, so the index buffer adds no sharing of vertices.
					indices(i) = i
				Next

				'Create the vertex buffers.
                Dim vertexBufferDesc As New BufferDescription()
                vertexBufferDesc.Usage = ResourceUsage.[Default]
                vertexBufferDesc.SizeInBytes = Utilities.SizeOf(Of ColorShader.Vertex)() * VertexCount
                vertexBufferDesc.BindFlags = BindFlags.VertexBuffer
                vertexBufferDesc.CpuAccessFlags = CpuAccessFlags.None
                vertexBufferDesc.OptionFlags = ResourceOptionFlags.None
                vertexBufferDesc.StructureByteStride = 0

                ' Create the vertex buffer.
                VertexBuffer = SharpDX.Direct3D11.Buffer.Create(device, BindFlags.VertexBuffer, vertices)

                'Create the Index buffers
                Dim indexBufferDesc As New BufferDescription()
                indexBufferDesc.Usage = ResourceUsage.[Default]
                indexBufferDesc.SizeInBytes = Utilities.SizeOf(Of ColorShader.Vertex)() * IndexCount
                indexBufferDesc.BindFlags = BindFlags.IndexBuffer
                indexBufferDesc.CpuAccessFlags = CpuAccessFlags.None
                indexBufferDesc.OptionFlags = ResourceOptionFlags.None
                indexBufferDesc.StructureByteStride = 0

                ' Create the index buffer.
                IndexBuffer = SharpDX.Direct3D11.Buffer.Create(device, BindFlags.IndexBuffer, indices)

				Return True
			Catch ex As Exception
				' If creating the index buffer fails, the vertex buffer may already exist;
				' ShutdownBuffers releases it.
				Return False
			End Try
		End Function

#End Region 'Functions

		Private Sub ShutdownBuffers()
			'Release the index buffer.
			If Not (IndexBuffer Is Nothing) Then
				IndexBuffer.Dispose()
				' Clearing the field lets a second Shutdown skip this disposal.
				IndexBuffer = Nothing
			End If

			'Release the vertey buffer.
			If Not (VertexBuffer Is Nothing) Then
				VertexBuffer.Dispose()
				VertexBuffer = Nothing
			End If
		End Sub

		Private Sub RenderBuffers(ByVal deviceContext As DeviceContext)
			' Set vertex buffer stride and offset.
            deviceContext.InputAssembler.SetVertexBuffers(0, New VertexBufferBinding(VertexBuffer, Utilities.SizeOf(Of ColorShader.Vertex)(), 0))

			' Set the index buffer to active in the input assembler so it can be rendered.
			deviceContext.InputAssembler.SetIndexBuffer(IndexBuffer, Format.R32_UInt, 0)

			' Set the type of primitive that should be rendered from this vertex buffer: triangles, or lines for Lines.
			deviceContext.InputAssembler.PrimitiveTopology = Topology
		End Sub

		Private Sub ReleaseModel()
			' The counts are kept, so they no longer describe any model data.
			ModelObject = Nothing
		End Sub

#End Region 'Private

#Region " Interfaces "

		''' <summary>
		''' MemberwiseClone copies references, so the clone shares the same buffers and model array
		''' as this instance.
		''' </summary>
		Public Function Clone() As Object Implements ICloneable.Clone
            Return MyBase.MemberwiseClone
		End Function

		Public Sub Dispose() Implements IDisposable.Dispose
			' These are the same buffers ShutdownBuffers releases, but the fields are not cleared
			' here.
			If Me.m_VertexBuffer IsNot Nothing Then
				Me.m_VertexBuffer.Dispose()
			End If
			If Me.m_IndexBuffer IsNot Nothing Then
				Me.m_IndexBuffer.Dispose()
			End If
		End Sub

#End Region 'Interfaces

#End Region 'Methods

#Region " Structures "

		Public Structure ModelFormat
			Public x, y, z As Single
			Public clr As Color4
		End Structure

#End Region 'Structures

	End Class
End Namespace
