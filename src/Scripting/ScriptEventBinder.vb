#Region " Imports "

Imports RRAutoLib.CTC

#End Region


Namespace Scripting


    ''' <summary>
    ''' Binds to a CTC object or other object whose events need to be monitored and passed to a host's IScriptEventHost
    ''' by invoking their event handlers.
    ''' </summary>
    Public NotInheritable Class ScriptEventBinder


#Region " Methods "

        ''' <summary>
        ''' Handler exceptions are reported and never rethrown. EndAwait always runs, even when the
        ''' handler throws.
        ''' </summary>
        Private Shared Async Function InvokeHandler(objBinding As ScriptEventBinding, objArgs As ScriptEventArgs) As Task

            Try
                ' A handler may return Nothing when it has no asynchronous work.
                Dim tskHandler As Task = objBinding.Handler.Invoke(objArgs)
                If tskHandler IsNot Nothing Then
                    Await tskHandler
                End If
            Catch ex As Exception
                ' The inner exception's message is preferred when one exists.
                CtcService.PostMessage(CtcService.MessageCat.Error, String.Format("Runtime error occured in [{0}]: {1}", objBinding.Name, If(ex.InnerException Is Nothing, ex.Message, ex.InnerException.Message)))
            Finally
                objArgs.EndAwait()
            End Try

        End Function

#End Region


    End Class

End Namespace
