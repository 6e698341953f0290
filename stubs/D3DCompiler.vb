' Stand-in for SharpDX's SharpDX.D3DCompiler namespace. Direct3D and its HLSL compiler are the
' renderer and the device, which these Linux machines lack; this file is written from the project's
' callers, and only what they call is here. The HLSL is still compiled for real, by glslang
' (glslangValidator), so a wrong file, entry point or shader fails with glslang's message.

Imports System.Diagnostics
Imports System.IO

Namespace SharpDX.D3DCompiler

    <Flags()>
    Public Enum ShaderFlags
        None = 0
    End Enum

    <Flags()>
    Public Enum EffectFlags
        None = 0
    End Enum

    ''' <summary>Thrown when a shader does not compile; the message is the compiler's output.</summary>
    Public Class CompilationException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>A compiled shader; it keeps the profile it was compiled for.</summary>
    Public Class ShaderBytecode
        Implements IDisposable

        Friend Sub New(ByVal profile As String)
            Me.Profile = profile
        End Sub

        Public ReadOnly Property Profile As String

        ''' <summary>
        ''' Compiles the HLSL file's entry point with glslangValidator, as a vertex shader for a vs_
        ''' profile and a pixel (fragment) shader for a ps_ one. A missing file throws
        ''' FileNotFoundException; a shader that does not compile, a missing entry point or another
        ''' profile throws CompilationException.
        ''' </summary>
        Public Shared Function CompileFromFile(ByVal fileName As String, ByVal entryPoint As String, ByVal profile As String,
                                               ByVal shaderFlags As ShaderFlags, ByVal effectFlags As EffectFlags) As ShaderBytecode
            ' The path is read as given: MONO_IOMAP=all lets Mono open paths with backslashes.
            Dim source As String = File.ReadAllText(fileName)
            Dim stage As String
            If profile IsNot Nothing AndAlso profile.StartsWith("vs_", StringComparison.OrdinalIgnoreCase) Then
                stage = "vert"
            ElseIf profile IsNot Nothing AndAlso profile.StartsWith("ps_", StringComparison.OrdinalIgnoreCase) Then
                stage = "frag"
            Else
                Throw New CompilationException("Unsupported shader profile: " & profile)
            End If
            If String.IsNullOrEmpty(entryPoint) Then Throw New CompilationException("No entry point given.")

            Dim outFile As String = Path.GetTempFileName()
            Try
                Dim info As New ProcessStartInfo("glslangValidator",
                    String.Format("-V -D -e ""{0}"" --stdin -S {1} -o ""{2}""", entryPoint, stage, outFile))
                info.UseShellExecute = False
                info.RedirectStandardInput = True
                info.RedirectStandardOutput = True
                info.RedirectStandardError = True
                info.CreateNoWindow = True

                Dim output As String
                Dim exitCode As Integer
                Try
                    Using proc As Process = Process.Start(info)
                        Dim errTask = proc.StandardError.ReadToEndAsync()
                        proc.StandardInput.Write(source)
                        proc.StandardInput.Close()
                        output = proc.StandardOutput.ReadToEnd() & errTask.Result
                        proc.WaitForExit()
                        exitCode = proc.ExitCode
                    End Using
                Catch ex As ComponentModel.Win32Exception
                    Throw New CompilationException("glslangValidator could not be started: " & ex.Message, ex)
                End Try

                Dim failed As Boolean = exitCode <> 0 OrElse output.IndexOf("Entry point not found", StringComparison.OrdinalIgnoreCase) >= 0
                If Not failed Then failed = New FileInfo(outFile).Length = 0
                If failed Then
                    Throw New CompilationException(fileName & " (" & entryPoint & ", " & profile & "): " & output.Trim())
                End If
                Return New ShaderBytecode(profile)
            Finally
                If File.Exists(outFile) Then File.Delete(outFile)
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The input signature of a compiled shader; there is nothing in it to read.</summary>
    Public Class ShaderSignature
        Implements IDisposable

        Private Sub New()
        End Sub

        Public Shared Function GetInputSignature(ByVal bytecode As ShaderBytecode) As ShaderSignature
            If bytecode Is Nothing Then Throw New ArgumentNullException("bytecode")
            Return New ShaderSignature()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
