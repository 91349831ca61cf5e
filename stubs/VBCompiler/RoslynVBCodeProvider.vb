' Stand-in for the VB compiler that Debian's Mono does not ship (vbnc): the site registers this
' provider under system.web/compilation/compilers, and Mono's ASP.NET build hands it the VB
' code it generates for Language="vb" markup. The code generator is VBCodeProvider's own; the
' compiling is handed on to Roslyn.
Imports System.CodeDom.Compiler
Imports System.IO
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic

Namespace Stubs

    Public Class RoslynVBCodeProvider
        Inherits Microsoft.VisualBasic.VBCodeProvider

        ''' <summary>Namespaces imported into every generated file, as a VB project imports them.</summary>
        Private Shared ReadOnly GlobalImports As String() = {"Microsoft.VisualBasic", "System", "System.Collections", "System.Collections.Generic", "System.Data", "System.Linq", "System.Web", "System.Web.UI", "System.Web.UI.WebControls"}

        ''' <summary>
        ''' Unlike the library's VBCodeProvider, which passes them to the vbc command line, this
        ''' override ignores CompilerOptions, IncludeDebugInformation and TreatWarningsAsErrors. A
        ''' referenced assembly that cannot be found is dropped silently here, where vbc reports an
        ''' error.
        ''' </summary>
        Public Overrides Function CompileAssemblyFromFile(ByVal options As CompilerParameters, ByVal ParamArray fileNames() As String) As CompilerResults
            Dim results As New CompilerResults(options.TempFiles)
            Dim trees As IEnumerable(Of SyntaxTree) = fileNames.Select(Function(f) VisualBasicSyntaxTree.ParseText(File.ReadAllText(f), path:=f))

            Dim references As New List(Of MetadataReference) From {MetadataReference.CreateFromFile(GetType(Object).Assembly.Location)}
            Dim frameworkDir As String = Path.GetDirectoryName(GetType(Object).Assembly.Location)
            For Each name As String In options.ReferencedAssemblies
                Dim location As String = If(File.Exists(name), name, Path.Combine(frameworkDir, name))
                If File.Exists(location) Then references.Add(MetadataReference.CreateFromFile(location))
            Next
            Dim facade As String = Path.Combine(frameworkDir, "Facades", "netstandard.dll")
            If File.Exists(facade) Then references.Add(MetadataReference.CreateFromFile(facade))

            Dim compileOptions As New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary,
                globalImports:=GlobalImports.Select(Function(n) GlobalImport.Parse(n)),
                optionStrict:=OptionStrict.Off, optionExplicit:=True, optionInfer:=True)

            If String.IsNullOrEmpty(options.OutputAssembly) Then options.OutputAssembly = options.TempFiles.AddExtension("dll", Not options.GenerateInMemory)
            Dim compilation As VisualBasicCompilation = VisualBasicCompilation.Create(Path.GetFileNameWithoutExtension(options.OutputAssembly), trees, references.Distinct(), compileOptions)
            Dim emitted As Emit.EmitResult
            Using output As FileStream = File.Create(options.OutputAssembly)
                emitted = compilation.Emit(output)
            End Using

            For Each d As Diagnostic In emitted.Diagnostics.Where(Function(x) x.Severity = DiagnosticSeverity.Error OrElse x.Severity = DiagnosticSeverity.Warning)
                Dim span As FileLinePositionSpan = d.Location.GetLineSpan()
                Dim err As New CompilerError(span.Path, span.StartLinePosition.Line + 1, span.StartLinePosition.Character + 1, d.Id, d.GetMessage())
                err.IsWarning = d.Severity = DiagnosticSeverity.Warning
                results.Errors.Add(err)
            Next
            If emitted.Success Then
                results.PathToAssembly = options.OutputAssembly
                If options.GenerateInMemory Then results.CompiledAssembly = Reflection.Assembly.Load(File.ReadAllBytes(options.OutputAssembly))
            Else
                results.NativeCompilerReturnValue = 1
            End If
            Return results
        End Function

    End Class

End Namespace
