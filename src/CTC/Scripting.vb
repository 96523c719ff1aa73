' Turns every script in CtcService.Scripts, plus the global script text, into VB source with
' CodeDOM. It then either renders that source for preview or compiles it in memory. CompileScript
' can bind the result by giving each Script an instance of its generated class, which Script uses
' at service start and in Execute; UnBindScript clears these. Script i is paired with generated
' class Script{i}, so the Scripts order must stay the same between generation and binding, which a
' single CompileScript call ensures.
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports Microsoft.VisualBasic

Namespace CTC
Public NotInheritable Class Scripting

    '------------------------------------------------------------------------------------------------------------------
    ' Manages run-time scripting functions.
    '------------------------------------------------------------------------------------------------------------------

    Private Shared _blnIsScriptBound As Boolean             ' Is script bound.
    ''' <summary>
    ''' One shared VB provider serves both preview and compile, so both see the same generated
    ''' source.
    ''' </summary>
    Private Shared _objProvider As CodeDomProvider = New VBCodeProvider()

    '------------------------------------------------------------------------------------------------------------------

    Private Shared Function GenerateScript() As CodeCompileUnit

        ' Generate the script for all scripts in the CtcService object.

        Const strIndent As String = ControlChars.Tab
        Dim objType As CodeTypeDeclaration
        Dim objCompileUnit As New CodeCompileUnit
        Dim objNamespace As New CodeNamespace("RRAutoScripting")
        objNamespace.Imports.Add(New CodeNamespaceImport("System"))
        objNamespace.Imports.Add(New CodeNamespaceImport("RRAutoLib"))
        objNamespace.Imports.Add(New CodeNamespaceImport("RRAutoLib.CTC"))
        objNamespace.Imports.Add(New CodeNamespaceImport("RRAutoLib.Loconet"))
        objNamespace.Imports.Add(New CodeNamespaceImport("RRAutoScripting.GlobalScript"))
        objCompileUnit.Namespaces.Add(objNamespace)

        ' Define individual scripts.

        For i As Integer = 0 To CtcService.Scripts.Count - 1

            ' Index naming: the third script becomes class Script2, and CompileScript creates
            ' "RRAutoScripting.Script2" for that same script.
            objType = New CodeTypeDeclaration("Script" & CStr(i))
            objType.Attributes = MemberAttributes.Public
            ' CodeDOM takes the first base type as the class base and later ones as interfaces, so
            ' the class derives from Object and implements IScriptItem.
            objType.BaseTypes.Add(GetType(Object))
            objType.BaseTypes.Add(GetType(IScriptItem))
            objNamespace.Types.Add(objType)

            ' Define name property.

            Dim objProperty As New CodeMemberProperty
            objProperty.Name = "Name"
            objProperty.Attributes = MemberAttributes.Final + MemberAttributes.Public
            objProperty.Type = New CodeTypeReference(GetType(String))
            ' The name is emitted as a string literal in the Return, so Name reports the script's
            ' name as it was when compiled.
            objProperty.GetStatements.Add(New CodeSnippetStatement(String.Format("{0}{0}{0}{0}Return ""{1}""", strIndent, CType(CtcService.Scripts(i), Script).Name)))
            objType.Members.Add(objProperty)

            ' Define Execute method.

            Dim objMethod As New CodeMemberMethod
            objMethod.Name = "Execute"
            objMethod.Attributes = MemberAttributes.Final + MemberAttributes.Public
            objMethod.Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "objSender"))
            objMethod.Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "objArgs"))
            objMethod.ImplementationTypes.Add(GetType(IScriptItem))
            objMethod.Statements.Add(New CodeSnippetStatement(String.Format("{0}{0}{0}Try", strIndent)))

            ' Insert the script body.

            If Not CType(CtcService.Scripts(i), Script).Script Is Nothing Then
                ' The trimmed source is split on line feeds, and each piece is emitted verbatim at
                ' four tabs inside the Try, so "A" & Lf & "B" yields two statements. The Catch
                ' reports runtime errors through CtcService.RaiseMessageEvent, so a script error
                ' is reported rather than thrown to the caller.
                For Each strLine As String In CType(CtcService.Scripts(i), Script).Script.Trim.Split(ControlChars.Lf)

                    ' Add a source code line.

                    objMethod.Statements.Add(New CodeSnippetStatement(String.Format("{0}{0}{0}{0}{1}", strIndent, strLine)))

                Next
            End If

            objMethod.Statements.Add(New CodeSnippetStatement(String.Format("{0}{0}{0}Catch ex As Exception", strIndent)))
            objMethod.Statements.Add(New CodeSnippetStatement(String.Format("{0}{0}{0}{0}CtcService.RaiseMessageEvent(""Runtime error occured in [Script.{1}]: "" & ex.Message)", strIndent, CType(CtcService.Scripts(i), Script).Name)))
            objMethod.Statements.Add(New CodeSnippetStatement(String.Format("{0}{0}{0}End Try", strIndent)))
            objType.Members.Add(objMethod)

        Next

        ' Define global script functions.

        objType = New CodeTypeDeclaration("GlobalScript")
        objType.Attributes = MemberAttributes.Public
        objNamespace.Types.Add(objType)

        If Not CtcService.GlobalScript Is Nothing Then
            ' Global lines become raw class members of GlobalScript. The namespace imports that
            ' class, so its shared members are reachable from the scripts without qualification.
            For Each strLine As String In CtcService.GlobalScript.Trim.Split(ControlChars.Lf)
                objType.Members.Add(New CodeSnippetTypeMember(String.Format("{0}{0}{1}", strIndent, strLine)))
            Next
        End If

        GenerateScript = objCompileUnit

    End Function

    Public Shared Function PreviewScript() As String

        ' Generate the script as VB.NET code for preview purposes.

        Dim objSW As New IO.StringWriter
        ' Renders the same compile unit as text without compiling or binding anything.
        _objProvider.GenerateCodeFromCompileUnit(Scripting.GenerateScript, _
            objSW, New CodeGeneratorOptions)
        PreviewScript = objSW.ToString

    End Function

    Public Shared Function CompileScript(ByVal blnBindScript As Boolean) As CompilerResults

        ' Compile and bind a script.

        Dim objCompilerParams As New CompilerParameters
        ' Compiled in memory as a library without debug information. Only System.dll and
        ' RRAutoLib.dll are added as references.
        With objCompilerParams
            .ReferencedAssemblies.Add("System.dll")
            .ReferencedAssemblies.Add("RRAutoLib.dll")
            .GenerateExecutable = False
            .GenerateInMemory = True
            .IncludeDebugInformation = False
        End With
        Dim objCompilerResults As CompilerResults = _
            _objProvider.CompileAssemblyFromDom( _
            objCompilerParams, _
            New CodeCompileUnit() {Scripting.GenerateScript})
        ' On errors nothing is bound, and any earlier binding stays as it was. The caller reads
        ' Errors from the returned results.
        If Not objCompilerResults.Errors.HasErrors Then

            ' Successfully compiled the scripts.
            ' Optionally bind the code.

            If blnBindScript Then
                For i As Integer = 0 To CtcService.Scripts.Count - 1
                    CType(CtcService.Scripts(i), Script).ScriptClass = objCompilerResults.CompiledAssembly.CreateInstance("RRAutoScripting.Script" & CStr(i))
                Next

                ' Set only after every script has its instance, and never cleared here;
                ' UnBindScript is the reset.
                _blnIsScriptBound = True
            End If

        End If

        Return objCompilerResults

    End Function

    Friend Shared ReadOnly Property IsScriptBound() As Boolean
        Get

            Return _blnIsScriptBound

        End Get
    End Property

    Friend Shared Sub UnBindScript()

        ' Unbind all script references.

        For Each objScript As Script In CtcService.Scripts
            objScript.ScriptClass = Nothing
        Next

        _blnIsScriptBound = False

    End Sub

End Class
End Namespace
