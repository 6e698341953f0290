' Holds the settings for a rendered window: per-instance title, size, vertical-blank waiting and
' near/far depth values, plus shared flags, border style and resource folder paths that every
' instance sees. Each constructor chains down to the three-argument one, which first calls Start
' to load defaults and then applies the title and size. Because Start writes the shared members,
' constructing any instance resets those shared values for all instances. The shared and depth
' properties have private setters, so outside code changes depth only through the two mutators and
' the shared values only through Start.
Imports System.Windows.Forms

Namespace DX11.System
    Public Class SystemConfiguration
#Region "Parameters"
        Private m_Title As String
        Private m_Width As Integer
        Private m_Height As Integer
        Private m_WaitVerticalBlanking As Boolean

        Public Property Title() As String
            Get
                Return m_Title
            End Get
            Set(value As String)
                m_Title = value
            End Set
        End Property

        Public Property Width() As Integer
            Get
                Return m_Width
            End Get
            Set(value As Integer)
                m_Width = value
            End Set
        End Property

        Public Property Height() As Integer
            Get
                Return m_Height
            End Get
            Set(value As Integer)
                m_Height = value
            End Set
        End Property

        Public Property WaitVerticalBlanking() As Boolean
            Get
                Return m_WaitVerticalBlanking
            End Get
            Set(value As Boolean)
                m_WaitVerticalBlanking = value
            End Set
        End Property
#End Region

#Region "Constructor"
        ''' <summary>
        ''' With no arguments the chain gives the default title at 1024 by 768.
        ''' </summary>
        Public Sub New()
            Me.New("DirectX Rendered View")
        End Sub

        Public Sub New(title As String)
            Me.New(title, 1024, 768)
        End Sub

        ''' <summary>
        ''' Start runs before the title and size are assigned, so the defaults do not overwrite
        ''' these arguments; WaitVerticalBlanking is kept apart from the shared VerticalSyncEnabled,
        ''' which Start sets to True.
        ''' </summary>
        Public Sub New(title As String, width As Integer, height As Integer)
            Me.Start()
            Me.Title = title
            Me.Width = width
            Me.Height = height
            Me.WaitVerticalBlanking = False
        End Sub
#End Region

#Region "Mutators"
        ''' <summary>
        ''' Public route to the privately set ScreenNear; a later call to Start replaces the value
        ''' with 0.1.
        ''' </summary>
        Public Sub SetScreenNear(InValue As Single)
            Me.ScreenNear = InValue
        End Sub

        ''' <summary>
        ''' Works like SetScreenNear but for ScreenDepth, which Start resets to 1000.
        ''' </summary>
        Public Sub SetScreendepth(invalue As Single)
            Me.ScreenDepth = invalue
        End Sub
#End Region


#Region "Static"
        ''' <summary>
        ''' Shared fields hold one value for the whole process, while m_ScreenDepth and m_ScreenNear
        ''' below belong to each instance.
        ''' </summary>
        Private Shared m_FullScreen As Boolean
        Private Shared m_VerticalSyncEnabled As Boolean
        Private m_ScreenDepth As Single
        Private m_ScreenNear As Single
        Private Shared m_BorderStyle As FormBorderStyle
        Private Shared m_ShadersFilePath As String
        Private Shared m_DataFilePath As String
        Private Shared m_ModelFilePath As String

        Public Shared Property FullScreen() As Boolean
            Get
                Return m_FullScreen
            End Get
            Private Set(value As Boolean)
                m_FullScreen = value
            End Set
        End Property

        Public Shared Property VerticalSyncEnabled() As Boolean
            Get
                Return m_VerticalSyncEnabled
            End Get
            Private Set(value As Boolean)
                m_VerticalSyncEnabled = value
            End Set
        End Property

        Public Property ScreenDepth() As Single
            Get
                Return m_ScreenDepth
            End Get
            Private Set(value As Single)
                m_ScreenDepth = value
            End Set
        End Property

        Public Property ScreenNear() As Single
            Get
                Return m_ScreenNear
            End Get
            Private Set(value As Single)
                m_ScreenNear = value
            End Set
        End Property

        Public Shared Property BorderStyle() As FormBorderStyle
            Get
                Return m_BorderStyle
            End Get
            Private Set(value As FormBorderStyle)
                m_BorderStyle = value
            End Set
        End Property

        ''' <summary>
        ''' location of shader files.
        ''' </summary>
        Public Shared Property ShadersFilePath() As String
            Get
                Return m_ShadersFilePath
            End Get
            Private Set(value As String)
                m_ShadersFilePath = value
            End Set
        End Property

        ''' <summary>
        ''' location of data files
        ''' </summary>
        Public Shared Property DataFilePath() As String
            Get
                Return m_DataFilePath
            End Get
            Private Set(value As String)
                m_DataFilePath = value
            End Set
        End Property

        ''' <summary>
        ''' Location of 3d model files.
        ''' </summary>
        Public Shared Property ModelFilePath() As String
            Get
                Return m_ModelFilePath
            End Get
            Private Set(value As String)
                m_ModelFilePath = value
            End Set
        End Property

        ''' <summary>
        ''' Loads defaults into both the shared members and this instance's depth values; since it
        ''' is public, calling it again after construction also discards values set through the
        ''' mutators.
        ''' </summary>
        Public Sub Start()

            FullScreen = False
            VerticalSyncEnabled = True
            ScreenDepth = 1000.0F
            ScreenNear = 0.1F
            BorderStyle = FormBorderStyle.Fixed3D
            ' The folder names are appended straight onto ExecutableFilePath with no separator
            ' added, so a value ending in a backslash gives a path ending in Shaders\, and one
            ' without it runs the folder name into the last path part.
            ShadersFilePath = (xApplication.ExecutableFilePath & "Shaders\")
            DataFilePath = (xApplication.ExecutableFilePath & "Data\")
            ModelFilePath = (xApplication.ExecutableFilePath & "Models\")

        End Sub
#End Region
    End Class
End Namespace
