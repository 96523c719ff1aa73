' Builds one Visual Basic source text from all enabled event, step and global scripts and compiles
' it in memory with Roslyn. On failure it maps each error back to a script; otherwise it can load
' the assembly and bind it. GenerateCode wraps every region in marker comments. When compiling
' fails, ParseMarker walks those markers with a stack to give each error a location and, inside
' user code, a line counted from the script's start. A bound assembly is kept in
' _objScriptAssembly for BindScript, UnbindScript and InvokeGlobalMethod, which find methods by
' the same script IDs GenerateCode used.
Imports System.Threading
Imports RRAutoLib.Loconet
Imports RRAutoLib.CTC

Namespace Scripting
Partial Public Module CompilerService
	#Region " Helper Classes "
	
    ''' <summary>
    ''' One compile error. Line and Column start as 1-based compiler positions; ParseMarker then
    ''' fills CodeType and Location and, for user code, makes Line relative to the script.
    ''' </summary>
    Public Class ScriptError
		
		Public Property CodeType As String
		Public Property Location As String
		Public Property Line As Integer
		Public Property Column As Integer
		Public Property ErrorText As String
		
	End Class
	
	#End Region
	 
    #Region " Code Generator "

    ''' <summary>
    ''' A marker is a comment line of "'•" plus a name, written once to open a region and again with
    ''' the same text to close it. Script markers add "-" and the ID in "N" format, which has no
    ''' hyphens, so splitting the line on "-" yields exactly two parts.
    ''' </summary>
    Public Function GenerateCode() As String

        Dim strScriptCode As String

        ' strScriptCode starts as Nothing, which string concatenation treats as empty.
        strScriptCode += $"'•Assembly{vbCrLf}" _
                     & $"Option Strict Off{vbCrLf}" _
                     & $"Option Explicit On{vbCrLf}" _
                     & $"Option Infer On{vbCrLf}" _
                     & $"{vbCrLf}" _
                     & $"Imports Microsoft.VisualBasic{vbCrLf}" _
                     & $"Imports System{vbCrLf}" _
                     & $"Imports System.Collections{vbCrLf}" _
                     & $"Imports System.Collections.Generic{vbCrLf}" _
                     & $"Imports System.Threading{vbCrLf}" _
                     & $"Imports System.Threading.Tasks{vbCrLf}" _
                     & $"Imports System.Linq{vbCrLf}" _
                     & $"Imports RRAutoLib.Loconet{vbCrLf}" _
                     & $"Imports RRAutoLib.CTC{vbCrLf}" _
                     & $"Imports RRAutoLib.Scripting{vbCrLf}" _
                     & $"{vbCrLf}" _
                     & $"Namespace CompiledUserScript{vbCrLf}"

        '------------------------------------------------------------------------------------------

        strScriptCode += $"{vbCrLf}" _
                     & $"    '•EventScriptsModule{vbCrLf}" _
                     & $"    Public Module EventScripts{vbCrLf}"

        Dim strScriptLines() As String

        ' Each enabled event script becomes an Async Function named "_" plus its ID, taking
        ' ScriptEventArgs and returning Task, to match the Func(Of ScriptEventArgs, Task) delegate
        ' BindScript creates.
        For Each objScript As EventScript In CtcService.EventScripts.Where(Function(s) s.Enabled)

            strScriptCode += $"{vbCrLf}" _
                          & $"        '•EventScriptMethod-{objScript.ID.ToString("N")}{vbCrLf}" _
                          & $"        Public Async Function _{objScript.ID.ToString("N")}(e As ScriptEventArgs) As Task{vbCrLf}" _
                          & $"            '•EventScriptUserCode-{objScript.ID.ToString("N")}{vbCrLf}"

            ' A string compared with Nothing is equal when empty, so an empty script leaves the
            ' method holding only its markers.
            If objScript.Script <> Nothing Then
                ' Turning CRLF into LF before splitting on LF gives exactly one generated line per
                ' user line, which ParseMarker needs to turn an error line into a line within the
                ' script.
                strScriptLines = objScript.Script.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
                For Each strScriptLine As String In strScriptLines
                    strScriptCode += $"            {strScriptLine}{vbCrLf}"
                Next
            End If

            strScriptCode += $"            '•EventScriptUserCode-{objScript.ID.ToString("N")}{vbCrLf}" _
                          & $"        End Function{vbCrLf}" _
                          & $"        '•EventScriptMethod-{objScript.ID.ToString("N")}{vbCrLf}"

        Next

        strScriptCode += $"{vbCrLf}" _
                     & $"    End Module{vbCrLf}" _
                     & $"    '•EventScriptsModule{vbCrLf}"

        '------------------------------------------------------------------------------------------

        strScriptCode += $"{vbCrLf}" _
                     & $"    '•StepScriptsModule{vbCrLf}" _
                     & $"    Public Module StepScripts{vbCrLf}"

        ' Each step script becomes a Sub that receives its own StepScript object, which BindScript
        ' passes when it runs the Sub once.
        For Each objScript As StepScript In CtcService.StepScripts.Where(Function(s) s.Enabled)

            strScriptCode += $"{vbCrLf}" _
                          & $"        '•StepScriptMethod-{objScript.ID.ToString("N")}{vbCrLf}" _
                          & $"        Public Sub _{objScript.ID.ToString("N")}(o as StepScript){vbCrLf}" _
                          & $"            '•StepScriptUserCode-{objScript.ID.ToString("N")}{vbCrLf}"

            If objScript.Script <> Nothing Then
                strScriptLines = objScript.Script.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
                For Each strScriptLine As String In strScriptLines
                    strScriptCode += $"                {strScriptLine}{vbCrLf}"
                Next
            End If

            strScriptCode += $"            '•StepScriptUserCode-{objScript.ID.ToString("N")}{vbCrLf}" _
                          & $"        End Sub{vbCrLf}" _
                          & $"        '•StepScriptMethod-{objScript.ID.ToString("N")}{vbCrLf}"

        Next

        strScriptCode += $"{vbCrLf}" _
                     & $"    End Module{vbCrLf}" _
                     & $"    '•StepScriptsModule{vbCrLf}"

        '------------------------------------------------------------------------------------------

        strScriptCode += $"{vbCrLf}" _
                     & $"    '•GlobalScriptsModule{vbCrLf}" _
                     & $"    Public Module GlobalScripts{vbCrLf}"

        ' Global scripts get no method wrapper and so no Method marker. Their code is placed
        ' straight into the GlobalScripts module as member declarations, which InvokeGlobalMethod
        ' finds by name.
        For Each objScript As GlobalScript In CtcService.GlobalScripts.Where(Function(s) s.Enabled)

            strScriptCode += $"{vbCrLf}" _
                          & $"        '•GlobalScriptUserCode-{objScript.ID.ToString("N")}{vbCrLf}"

            If objScript.Script <> Nothing Then
                strScriptLines = objScript.Script.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
                For Each strScriptLine As String In strScriptLines
                    strScriptCode += $"        {strScriptLine}{vbCrLf}"
                Next
            End If

            strScriptCode += $"        '•GlobalScriptUserCode-{objScript.ID.ToString("N")}{vbCrLf}"

        Next

        strScriptCode += $"{vbCrLf}" _
                     & $"    End Module{vbCrLf}" _
                     & $"    '•GlobalScriptsModule{vbCrLf}"

        '------------------------------------------------------------------------------------------

        strScriptCode += $"{vbCrLf}" _
                        & $"End Namespace{vbCrLf}" _
                        & $"'•Assembly"

        Return strScriptCode

    End Function

    Private Function ParseMarker(straScriptLines As String(), intCurrLinePos As Integer, strMarkerName As String, objMarkers As Stack, objErrors As List(Of ScriptError)) As Boolean

        If straScriptLines(intCurrLinePos - 1).Trim().StartsWith($"'•{strMarkerName}") Then

            Dim MarkerItem = objMarkers.Peek

            ' The top of the stack holds the innermost open region. The same name there means this
            ' line closes it; any other name means a nested region opens.
            If MarkerItem.Context = strMarkerName Then

                objMarkers.Pop()

            Else 'Begin Marker

                Dim strLocation As String

                ' "EventScriptsModule" has no "-" and gets its own name as location.
                ' "EventScriptUserCode-<id>" gives "EventScript: " plus the script's name.
                Dim straMarkerParts As String() = straScriptLines(intCurrLinePos - 1).Split(New Char() {"-"c})
                If straMarkerParts.Count = 2 Then

                    Dim gScriptId As Guid = New Guid(straMarkerParts(1))

                    Dim strScriptType As String
                    If strMarkerName.EndsWith("UserCode") Then
                        strScriptType = strMarkerName.Replace("UserCode", "")
                    Else
                        strScriptType = strMarkerName
                    End If
                    Dim strScriptName As String
                    Select Case True
                        Case strMarkerName.StartsWith("EventScript") : strScriptName = CtcService.EventScripts(gScriptId).Name
                        Case strMarkerName.StartsWith("StepScript") : strScriptName = CtcService.StepScripts(gScriptId).Name
                        Case strMarkerName.StartsWith("GlobalScript") : strScriptName = CtcService.GlobalScripts(gScriptId).Name
                    End Select
                    strLocation = $"{strScriptType}: {strScriptName}"

                Else
                    strLocation = strMarkerName
                End If

                objMarkers.Push(New With {.Context = strMarkerName, .Location = strLocation, .Line = intCurrLinePos})

            End If

            For Each objError As ScriptError In objErrors
                ' Lines are scanned downward and errors already labelled are skipped. Each error
                ' therefore takes the location of the top region at the first marker after it,
                ' which is the innermost region containing it.
                If objError.Location = Nothing AndAlso objError.Line < intCurrLinePos Then
                    Dim blnCodeTypeIsUserScript As Boolean = MarkerItem.Context.EndsWith("UserCode")
                    objError.CodeType = If(blnCodeTypeIsUserScript, "User Script", "Auto Generated")
                    objError.Location = MarkerItem.Location
                    ' Only user-code errors are shifted by the opening marker's line; errors in
                    ' generated code keep their line in the whole generated text.
                    If blnCodeTypeIsUserScript Then objError.Line -= MarkerItem.Line
                End If
            Next

            Return True

        End If

        Return False

    End Function

	#End Region

    #Region " Code Compiler "
    Private _objScriptAssembly As Reflection.Assembly

    ''' <summary>
    ''' Returns the method's result. It returns Nothing when no assembly is bound, when
    ''' GlobalScripts has no public method of that name, or when the call throws, in which case a
    ''' message is posted.
    ''' </summary>
    Friend Function InvokeGlobalMethod(strMethodName As String) As Object

        If _objScriptAssembly IsNot Nothing Then
            Dim objScriptMethod As Reflection.MethodInfo = _objScriptAssembly.GetType("CompiledUserScript.GlobalScripts").GetMethod(strMethodName)
            If objScriptMethod IsNot Nothing Then
                Try
                    ' Module members compile to shared methods, so the target is Nothing. With no
                    ' arguments, a method that takes parameters fails here and is reported like
                    ' any other runtime error.
                    Return objScriptMethod.Invoke(Nothing, Nothing)
                Catch ex As Exception
                    ' Reflection wraps the script's own exception, so its inner exception gives
                    ' the meaningful message.
                    CtcService.PostMessage(CtcService.MessageCat.Exception, $"Runtime error occurred in {strMethodName}(): {If(ex.InnerException Is Nothing, ex.Message, ex.InnerException.Message)}")
                End Try
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Compiles the generated source in memory and returns its errors, placed by ParseMarker. With
    ''' blnBind and no errors, the assembly is loaded, each event script's method is bound to the
    ''' events it names and each step script's method is run so that it defines its steps.
    ''' </summary>
    Public Function CompileScript(blnBind As Boolean) As List(Of ScriptError)

        Dim objTree = Microsoft.CodeAnalysis.VisualBasic.VisualBasicSyntaxTree.ParseText(GenerateCode())
        ' The generated imports need mscorlib, System, System.Core and Microsoft.VisualBasic.
        Dim objReferences = {GetType(Object), GetType(Uri), GetType(Enumerable), GetType(Constants), GetType(CtcService)}.Select(Function(t) Microsoft.CodeAnalysis.MetadataReference.CreateFromFile(t.Assembly.Location))
        Dim objCompilation = Microsoft.CodeAnalysis.VisualBasic.VisualBasicCompilation.Create("CompiledUserScript", {objTree}, objReferences,
            New Microsoft.CodeAnalysis.VisualBasic.VisualBasicCompilationOptions(Microsoft.CodeAnalysis.OutputKind.DynamicallyLinkedLibrary))
        Dim objErrors As New List(Of ScriptError)

        Using objStream As New IO.MemoryStream
            ' Only errors are collected; warnings do not stop loading.
            For Each objDiagnostic In objCompilation.Emit(objStream).Diagnostics.Where(Function(d) d.Severity = Microsoft.CodeAnalysis.DiagnosticSeverity.Error)
                Dim sctPosition = objDiagnostic.Location.GetLineSpan.StartLinePosition
                ' Roslyn positions are 0-based, so both are raised by one.
                objErrors.Add(New ScriptError With {.Line = sctPosition.Line + 1, .Column = sctPosition.Character + 1, .ErrorText = objDiagnostic.GetMessage})
            Next

            If objErrors.Count > 0 Then
                ' The lines as the compiler counts them, so that error lines and marker lines agree.
                Dim straScriptLines As String() = objTree.GetText.Lines.Select(Function(l) l.ToString).ToArray
                Dim objMarkers As New Stack
                ' The bottom entry has an empty context that matches no marker name, so it is
                ' never popped and Peek always has an item.
                objMarkers.Push(New With {.Context = "", .Location = "", .Line = 0})
                For intLinePos As Integer = 1 To straScriptLines.Length
                    For Each strMarkerName In {"Assembly", "EventScriptsModule", "EventScriptMethod", "EventScriptUserCode", "StepScriptsModule", "StepScriptMethod", "StepScriptUserCode", "GlobalScriptsModule", "GlobalScriptUserCode"}
                        If ParseMarker(straScriptLines, intLinePos, strMarkerName, objMarkers, objErrors) Then Exit For
                    Next
                Next
            ElseIf blnBind Then
                ' The emitted bytes are loaded only when there are no errors and binding was asked
                ' for.
                _objScriptAssembly = Reflection.Assembly.Load(objStream.ToArray)
                BindScript()
            End If
        End Using

        Return objErrors

    End Function

    Private Sub BindScript()

        Dim objType As Type = _objScriptAssembly.GetType("CompiledUserScript.EventScripts")
        For Each objScript As EventScript In CtcService.EventScripts.Where(Function(s) s.Enabled)
            ' The delegate type matches the generated Async Function, so each handler is called
            ' with ScriptEventArgs and returns the method's Task.
            Dim delHandler = [Delegate].CreateDelegate(GetType(Func(Of ScriptEventArgs, Task)), objType.GetMethod($"_{objScript.ID.ToString("N")}"))
            For Each objBinding As EventScript.EventBinding In objScript.EventBindings
                ' objScript.ToString is the key that UnbindScript later passes to remove the same
                ' handler.
                objBinding.Owner.ScriptEventBinder.BindHandler(objBinding.EventName, objScript.ToString, delHandler)
            Next
        Next

        objType = _objScriptAssembly.GetType("CompiledUserScript.StepScripts")
        For Each objScript As StepScript In CtcService.StepScripts.Where(Function(s) s.Enabled)
            Try
                ' Each step script runs once with its own object. A failure is posted and the
                ' remaining step scripts still run.
                objType.GetMethod($"_{objScript.ID.ToString("N")}").Invoke(Nothing, {objScript})
            Catch ex As Exception
                CtcService.PostMessage(CtcService.MessageCat.Exception, $"Runtime error occurred in [{objScript}]: {If(ex.InnerException Is Nothing, ex.Message, ex.InnerException.Message)}")
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Removes the event scripts' handlers and lets go of the compiled assembly.
    ''' </summary>
    Friend Sub UnbindScript()

        If _objScriptAssembly Is Nothing Then Exit Sub
        For Each objScript As EventScript In CtcService.EventScripts.Where(Function(s) s.Enabled)
            For Each objBinding As EventScript.EventBinding In objScript.EventBindings
                objBinding.Owner.ScriptEventBinder.UnbindHandler(objBinding.EventName, objScript.ToString)
            Next
        Next
        ' From here on IsScriptBound is False and InvokeGlobalMethod returns Nothing.
        _objScriptAssembly = Nothing

    End Sub

    Public ReadOnly Property IsScriptBound As Boolean
        Get
            Return _objScriptAssembly IsNot Nothing
        End Get
    End Property
	
    ''' <summary>
    ''' Compiles only to report errors, without loading or binding anything.
    ''' </summary>
    Public Function ValidateScript() As List(Of ScriptError)
		Return CompileScript(False)
	End Function
	
	#End Region

End Module
End Namespace
