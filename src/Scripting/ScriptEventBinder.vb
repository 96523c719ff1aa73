#Region " Imports "

Imports RRAutoLib.CTC

#End Region


Namespace Scripting


    ''' <summary>
    ''' Binds to a CTC object or other object whose events need to be monitored and passed to a host's IScriptEventHost
    ''' by invoking their event handlers.
    ''' </summary>
    Public NotInheritable Class ScriptEventBinder

        Private _objEvents As New Dictionary(Of String, List(Of ScriptEventBinding))

        ''' <summary>
        ''' The owner names the script events it raises.
        ''' </summary>
        Public Sub New(objOwner As ISupportsScriptEvents, ParamArray straEventNames As String())
            For Each strEventName As String In straEventNames
                _objEvents.Add(strEventName, New List(Of ScriptEventBinding))
            Next
        End Sub

        ''' <summary>
        ''' Binds a script's handler, under the script's name, to one of the owner's events.
        ''' </summary>
        Friend Sub BindHandler(strEventName As String, strName As String, delHandler As Func(Of ScriptEventArgs, Task))
            _objEvents(strEventName).Add(New ScriptEventBinding With {.Name = strName, .Handler = delHandler})
        End Sub

        Friend Sub UnbindHandler(strEventName As String, strName As String)
            _objEvents(strEventName).RemoveAll(Function(b) b.Name = strName)
        End Sub


#Region " Methods "

        ''' <summary>
        ''' Runs the handlers bound to the event in turn, each until it ends or releases the caller by
        ''' EndAwait. Only to be called on the CTC thread.
        ''' </summary>
        Friend Async Function InvokeHandlersOnCtc(objArgs As ScriptEventArgs) As Task
            Dim objBindings As List(Of ScriptEventBinding) = Nothing
            If Not _objEvents.TryGetValue(objArgs.EventName, objBindings) Then Return
            For Each objBinding As ScriptEventBinding In objBindings.ToArray
                ' Each handler gets arguments with an await of its own, so its end releases no other handler's await.
                Dim objHandlerArgs As New ScriptEventArgs(objArgs)
                Dim tskAwait As Task = objHandlerArgs.BeginAwait()
                Dim tskHandler As Task = InvokeHandler(objBinding, objHandlerArgs)
                Await tskAwait
            Next
        End Function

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

    ''' <summary>
    ''' The arguments a script event hands to its handlers.
    ''' </summary>
    Public NotInheritable Class ScriptEventArgs
        Inherits EventArgs

        Private _objSender As Object
        Private _strEventName As String
        Private _objData As Object
        Private _sctCancelToken As Threading.CancellationToken
        Private _objReqCancel As New Runtime.CompilerServices.StrongBox(Of Boolean)
        Private _objAwait As TaskCompletionSource(Of Boolean)

        Public Sub New(objSender As Object, strEventName As String, objData As Object, sctCancelToken As Threading.CancellationToken)
            _objSender = objSender
            _strEventName = strEventName
            _objData = objData
            _sctCancelToken = sctCancelToken
        End Sub

        ''' <summary>
        ''' The arguments for one handler: the same event and ReqCancel, with an await of its own.
        ''' </summary>
        Friend Sub New(objArgs As ScriptEventArgs)
            Me.New(objArgs._objSender, objArgs._strEventName, objArgs._objData, objArgs._sctCancelToken)
            _objReqCancel = objArgs._objReqCancel
        End Sub

        Public ReadOnly Property Sender As Object
            Get
                Return _objSender
            End Get
        End Property

        Public ReadOnly Property EventName As String
            Get
                Return _strEventName
            End Get
        End Property

        Public ReadOnly Property Data As Object
            Get
                Return _objData
            End Get
        End Property

        Public ReadOnly Property CancelToken As Threading.CancellationToken
            Get
                Return _sctCancelToken
            End Get
        End Property

        ''' <summary>
        ''' A handler sets ReqCancel.Value to True to cancel the native action that follows the event.
        ''' </summary>
        Public ReadOnly Property ReqCancel As Runtime.CompilerServices.StrongBox(Of Boolean)
            Get
                Return _objReqCancel
            End Get
        End Property

        Friend Function BeginAwait() As Task
            _objAwait = New TaskCompletionSource(Of Boolean)
            Return _objAwait.Task
        End Function

        ''' <summary>
        ''' Releases the object that awaits the running handler; the handler may go on running.
        ''' </summary>
        Public Sub EndAwait()
            _objAwait.TrySetResult(True)
        End Sub

    End Class

    ''' <summary>
    ''' A script's handler bound to one script event, under the script's name.
    ''' </summary>
    Friend NotInheritable Class ScriptEventBinding

        Friend Property Name As String
        Friend Property Handler As Func(Of ScriptEventArgs, Task)

    End Class

End Namespace
