' Stand-in for SharpDX.D3DCompiler. The HLSL compiler is part of Windows; here compiling checks that
' the entry point is defined in the source and keeps the source text as the bytecode.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace SharpDX.D3DCompiler

    Public Class ShaderBytecode
        Implements IDisposable

        Public ReadOnly Property Data As Byte()

        Public Sub New(ByVal buffer As Byte())
            Data = buffer
        End Sub

        Public Shared Widening Operator CType(ByVal bytecode As ShaderBytecode) As Byte()
            Return bytecode.Data
        End Operator

        Public Shared Function Compile(ByVal shaderSource As String, ByVal entryPoint As String, ByVal profile As String) As CompilationResult
            If Not Regex.IsMatch(shaderSource, "\b" & Regex.Escape(entryPoint) & "\s*\(") Then
                Return New CompilationResult(Nothing, Result.Fail, "error X3501: '" & entryPoint & "': entrypoint not found")
            End If
            Return New CompilationResult(New ShaderBytecode(Encoding.UTF8.GetBytes(shaderSource)), Result.Ok, Nothing)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class CompilationResult
        Inherits CompilationResultBase(Of ShaderBytecode)

        Public Sub New(ByVal bytecode As ShaderBytecode, ByVal resultCode As Result, ByVal message As String)
            MyBase.New(bytecode, resultCode, message)
        End Sub
    End Class

End Namespace
