Imports System.IO

''' <summary>
''' Where the running program lies; SystemConfiguration.Start appends the Shaders, Data and
''' Models folder names to ExecutableFilePath.
''' </summary>
Public NotInheritable Class xApplication

    ''' <summary>
    ''' The program's folder, ending in a directory separator.
    ''' </summary>
    Public Shared ReadOnly Property ExecutableFilePath() As String
        Get
            Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
            If Not folder.EndsWith(Path.DirectorySeparatorChar) Then
                folder &= Path.DirectorySeparatorChar
            End If
            Return folder
        End Get
    End Property

End Class
