Imports RRAutoLib.Scripting

Namespace CTC
    <Serializable()>
    Partial Public NotInheritable Class Sensor
        Inherits CtcObjectBase
        Implements ISupportsScriptEvents

#Region " Set State "

        ''' <summary>
        ''' Runs SetStateOnCtc on a thread pool thread. This async method may be called
        ''' in any context.
        ''' </summary>
        Public Function SetStateAsync(ByVal enuState As ObjectState,
                                      ByVal strCaller As String,
                                      ByVal strUsr As String) As Task

            ' Task.Run unwraps the async lambda, so the returned task completes only after
            ' SetStateOnCtc and all its handlers finish.
            Return Task.Run(Async Function()
                                Await SetStateOnCtc(enuState, strCaller, strUsr)
                            End Function)
        End Function

        ''' <summary>
        ''' Performs the SetState action on Sensor. This async method only returns when all invoked event handlers return to it.
        ''' </summary>
        Public Async Function SetStateOnCtc(ByVal enuState As ObjectState,
                                            ByVal strCaller As String,
                                            ByVal strUsr As String) As Task

            ' If changing state, change the state value and notify the clients.
            If enuState <> _enuState Then
                ' The field is assigned before any notification so clients and handlers read the
                ' new state.
                _enuState = enuState
                NotifyObjectChanged(Me)
                CtcService.PostMessage(CtcService.MessageCat.Native, $"[{ToString}] has been set to [{_enuState}].")

                ' Invoke StateChanged event handlers.
                Await ScriptEventBinder.InvokeHandlersOnCtc(New ScriptEventArgs(Me, "StateChanged", strCaller, strUsr))
                ' Script handlers run before the .NET event is raised, and both happen only on an
                ' actual change.
                RaiseStateChangedEvent(strCaller)

            Else
                CtcService.PostMessage(CtcService.MessageCat.Native, $"[{ToString}] already set to [{_enuState}].")

            End If

            ' Invoke StateReported event handlers.
            Await ScriptEventBinder.InvokeHandlersOnCtc(New ScriptEventArgs(Me, "StateReported", strCaller, strUsr))
            ' StateReported fires on every call, even when the state was unchanged, so repeated
            ' reports still reach listeners.
            RaiseStateReportedEvent(strCaller)
        End Function

#End Region

    End Class
End Namespace
