' Stand-in for SharpDX's SharpDX.Toolkit.Graphics namespace. It draws through Direct3D, the renderer
' and the device, which these Linux machines lack; this file is written from the project's callers,
' and only what they call is here. SpriteBatch draws nothing but records the strings it was given;
' SpriteFont measures text with System.Drawing (Arial, 16 pixels).

Imports System.Drawing
Imports System.IO

Namespace SharpDX.Toolkit.Graphics

    Public Enum SpriteSortMode
        BackToFront = 3
    End Enum

    <Flags()>
    Public Enum SpriteEffects
        None = 0
    End Enum

    Public Class GraphicsDevice
        Implements IDisposable

        Public Shared Function [New](ByVal device As SharpDX.Direct3D11.Device) As GraphicsDevice
            If device Is Nothing Then Throw New ArgumentNullException("device")
            Return New GraphicsDevice()
        End Function

        ''' <summary>Nothing is drawn, so the viewports are not kept.</summary>
        Public Sub SetViewports(ByVal ParamArray viewports() As SharpDX.ViewportF)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Draws nothing. Begin and End must pair up, and DrawString must come between them; the strings
    ''' drawn since the last Begin are kept in DrawnStrings.
    ''' </summary>
    Public Class SpriteBatch
        Implements IDisposable

        Public Sub New(ByVal device As GraphicsDevice, ByVal batchCapacity As Integer)
            If device Is Nothing Then Throw New ArgumentNullException("device")
        End Sub

        Private m_IsBegun As Boolean
        Public ReadOnly Property DrawnStrings As New List(Of String)

        Public Sub Begin(ByVal sortMode As SpriteSortMode, ByVal blendState As Object, ByVal samplerState As Object,
                         ByVal depthStencilState As Object, ByVal rasterizerState As Object, ByVal effect As Object)
            If m_IsBegun Then Throw New InvalidOperationException("Begin was called twice without End.")
            m_IsBegun = True
            DrawnStrings.Clear()
        End Sub

        Public Sub [End]()
            If Not m_IsBegun Then Throw New InvalidOperationException("End was called without Begin.")
            m_IsBegun = False
        End Sub

        Public Sub DrawString(ByVal font As SpriteFont, ByVal text As String, ByVal position As SharpDX.Vector2, ByVal color As SharpDX.Color)
            DrawString(font, text, position, color, 0.0F, SharpDX.Vector2.Zero, SharpDX.Vector2.One, SpriteEffects.None, 0.0F)
        End Sub

        Public Sub DrawString(ByVal font As SpriteFont, ByVal text As String, ByVal position As SharpDX.Vector2, ByVal color As SharpDX.Color,
                              ByVal rotation As Single, ByVal origin As SharpDX.Vector2, ByVal scale As SharpDX.Vector2,
                              ByVal effects As SpriteEffects, ByVal layerDepth As Single)
            If font Is Nothing Then Throw New ArgumentNullException("font")
            If text Is Nothing Then Throw New ArgumentNullException("text")
            If Not m_IsBegun Then Throw New InvalidOperationException("DrawString was called outside Begin and End.")
            DrawnStrings.Add(text)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A font file loaded as bytes; text is measured as Arial at 16 pixels.</summary>
    Public Class SpriteFont
        Implements IDisposable

        Private m_Font As Font
        Private m_Bitmap As Bitmap
        Private m_Graphics As System.Drawing.Graphics

        Private Sub New()
            m_Font = New Font("Arial", 16, GraphicsUnit.Pixel)
            m_Bitmap = New Bitmap(1, 1)
            m_Graphics = System.Drawing.Graphics.FromImage(m_Bitmap)
        End Sub

        ''' <summary>Reads the file (FileNotFoundException when it is missing); any content is accepted.</summary>
        Public Shared Function Load(ByVal device As GraphicsDevice, ByVal fileName As String) As SpriteFont
            File.ReadAllBytes(fileName)
            Return New SpriteFont()
        End Function

        Public Function MeasureString(ByVal text As String) As SharpDX.Vector2
            If m_Graphics Is Nothing Then Throw New ObjectDisposedException("SpriteFont")
            If String.IsNullOrEmpty(text) Then Return New SharpDX.Vector2(0.0F, 0.0F)
            Dim size As SizeF = m_Graphics.MeasureString(text, m_Font)
            Return New SharpDX.Vector2(size.Width, size.Height)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Graphics IsNot Nothing Then m_Graphics.Dispose() : m_Graphics = Nothing
            If m_Bitmap IsNot Nothing Then m_Bitmap.Dispose() : m_Bitmap = Nothing
            If m_Font IsNot Nothing Then m_Font.Dispose() : m_Font = Nothing
        End Sub
    End Class

End Namespace
