' Wraps a fragment of VB source as the body of a generated method, compiles it in memory with the
' VB CodeDOM provider, and then either runs it against a DS4Core instance (Execute) or returns the
' compiler results (Compile). Both methods build the same wrapper: fixed Imports, namespace
' DS4Comp, class DS4CompClass and Sub DS4CompExecute(ByRef Laser As Object). Execute finds the
' class and method by those literal names, so the wrapper text and the reflection strings must
' change together. Failures are reported through MsgBox or the console rather than thrown to the
' caller.
Imports System.Text
Imports System.CodeDom.Compiler

Public Class DS4Compiler

    Public Shared Sub Execute(vbCode As String, _Laser As DS4Core)
        ' VB string comparison treats Nothing as "", so both an empty and a Nothing script skip
        ' compilation and execution entirely.
        If vbCode <> "" Then

            Dim Compiler As New VBCodeProvider()
            Dim Parameters As New CompilerParameters()
            Dim Results As CompilerResults

            Dim ScriptInstance = Nothing
            Dim AssemblyInstance As System.Reflection.Assembly
            Dim ExecuteMethod As System.Reflection.MethodInfo
            Dim ScriptType As Type

            Try
                Parameters.ReferencedAssemblies.Add("system.dll")
                Parameters.ReferencedAssemblies.Add("system.data.dll")
                ' The generated Imports name DS4Core namespaces, so the script cannot compile
                ' without this reference.
                Parameters.ReferencedAssemblies.Add("DS4Core.dll")

                ' The compiled assembly is loaded into this process and reached below through
                ' Results.CompiledAssembly.
                Parameters.GenerateInMemory = True

                Dim SourceCode As New StringBuilder("")
                SourceCode.Append("Imports System" & vbCrLf)
                SourceCode.Append("Imports System.Xml" & vbCrLf)
                SourceCode.Append("Imports System.Data" & vbCrLf)
                SourceCode.Append("Imports DS4Core.UnitaMisura" & vbCrLf)
                SourceCode.Append("Imports DS4Core.DS4components.SegnaliOutput" & vbCrLf)
                SourceCode.Append("Imports DS4Core.DS4components.SegnaliInput" & vbCrLf)
                SourceCode.Append("Namespace DS4Comp" & vbCrLf)
                SourceCode.Append("Class DS4CompClass " & vbCrLf)
                SourceCode.Append("Public Sub DS4CompExecute(ByRef Laser As Object) " & vbCrLf)
                ' The script is pasted verbatim as the method body, so it must be statements only;
                ' for example, a script that itself contains "End Sub" closes the wrapper early
                ' and fails to compile.
                SourceCode.Append(vbCode & vbCrLf)
                SourceCode.Append("End Sub" & vbCrLf)
                SourceCode.Append("End Class " & vbCrLf)
                SourceCode.Append("End Namespace" & vbCrLf)

                Try
                    Results = Compiler.CompileAssemblyFromSource(Parameters, SourceCode.ToString())

                    If (Results.Errors.HasErrors) Then
                        For i As Integer = 0 To Results.Errors.Count - 1
                            Console.WriteLine("Errore: " & Results.Errors.Item(i).ErrorNumber.ToString & " , " & Results.Errors.Item(i).ErrorText)
                        Next
                        ' With compile errors the script never runs; they and any warnings are
                        ' only written to the console.
                        Exit Sub
                    End If


                    'istanzio l'oggetto
                    AssemblyInstance = Results.CompiledAssembly
                    ' The name must match the Namespace and Class lines of the wrapper, or no
                    ' instance is created.
                    ScriptInstance = AssemblyInstance.CreateInstance("DS4Comp.DS4CompClass")

                    'istanzio il tipo
                    ScriptType = ScriptInstance.GetType()
                    ExecuteMethod = ScriptType.GetMethod("DS4CompExecute")

                    'passo gli argomenti
                    Dim args(0) As Object
                    ' The parameter is ByRef, but Invoke only writes a reassigned value back into
                    ' args(0), so the caller's _Laser reference never changes.
                    args(0) = _Laser

                    'invoco il metodo
                    ExecuteMethod.Invoke(ScriptInstance, args)

                Catch ex As Exception
                    ' Invoke wraps exceptions thrown by the script in a TargetInvocationException,
                    ' so the inner message is the script's own error; other exceptions are shown
                    ' directly.
                    MsgBox(If(ex.InnerException, ex).Message)
                End Try


            Catch ex As Exception
                ' Catches failures while preparing the compiler parameters or the wrapper source.
                MsgBox(ex.Message)

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Builds the same wrapper as Execute but never runs it; unlike Execute, an empty script is
    ''' still compiled into an empty method body.
    ''' </summary>
    Public Shared Function Compile(vbCode As String, _Laser As DS4Core) As CompilerResults

        Dim Compiler As New VBCodeProvider()
        Dim Parameters As New CompilerParameters()
        Dim Results As CompilerResults = Nothing

        Try
            Parameters.ReferencedAssemblies.Add("system.dll")
            Parameters.ReferencedAssemblies.Add("system.data.dll")
            Parameters.ReferencedAssemblies.Add("DS4Core.dll")

            Parameters.GenerateInMemory = True

            Dim SourceCode As New StringBuilder("")
            SourceCode.Append("Imports System" & vbCrLf)
            SourceCode.Append("Imports System.Xml" & vbCrLf)
            SourceCode.Append("Imports System.Data" & vbCrLf)
            SourceCode.Append("Imports DS4Core.UnitaMisura" & vbCrLf)
            SourceCode.Append("Imports DS4Core.DS4components.SegnaliOutput" & vbCrLf)
            SourceCode.Append("Imports DS4Core.DS4components.SegnaliInput" & vbCrLf)
            SourceCode.Append("Namespace DS4Comp" & vbCrLf)
            SourceCode.Append("Class DS4CompClass " & vbCrLf)
            SourceCode.Append("Public Sub DS4CompExecute(ByRef Laser As Object) " & vbCrLf)
            SourceCode.Append(vbCode & vbCrLf)
            SourceCode.Append("End Sub" & vbCrLf)
            SourceCode.Append("End Class " & vbCrLf)
            SourceCode.Append("End Namespace" & vbCrLf)
            Try
                Results = Compiler.CompileAssemblyFromSource(Parameters, SourceCode.ToString())
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' Results stays Nothing when compilation threw, so callers must check for Nothing before
        ' reading Errors.
        Return Results

    End Function


End Class
