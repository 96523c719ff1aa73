Option Explicit On
Option Strict On
Imports System.Threading

Namespace CTC
''' <summary>
'''  Represents a special type of script that consists of a series of steps
'''  that flow sequentially, from start to finish.
''' </summary>
''' <remarks>
'''  Step-scripts are a convenient way to lay out a script in cases where the
'''  script's logic is best represented as a series of steps that flow from start
'''  to finish.  They are particularly well-adapted to roadwork applications,
'''  where the movement and actions of the roadwork crew can naturally be
'''  represented as a series of steps with some sort of time duration.
'''  <para/>
'''  A step-script consists of one or more steps, and sequentially steps through
'''  each, starting with the first and proceeding to the next.  When it reaches
'''  the last step, it pauses execution for that step's specified execution
'''  duration before looping back to the first step.  A step's duration is
'''  specified in terms of railroad time.  To make this process convenient and
'''  efficient, the step-script class has methods for converting wait times in
'''  terms of real time into rrtime, and vice versa.
'''  <para/>
'''  If implemented as planned, it should be possible to dynamically insert
'''  and delete steps while the script is running, making it possible to change
'''  a step-script "on the fly."  Further, it should be possible to force an
'''  immediate transition to any desired step, allowing for in-flight script
'''  editing and situations that require
''' </remarks>
<Serializable>
Partial Public NotInheritable Class StepScript
    Inherits CtcObjectBase
    Implements IScript

#Region " Methods and Subroutines "

#Region " Script-SAFE "

    ''' Script-safe version.
    Private Async Function Execute() As Task Implements IScript.Execute

        ' Each pass runs one step; the next step runs in the next pass, after a yield that lets a
        ' queued stop run, so a long or looping run does not nest calls.
        Do
        ' Use a "Try..." structure to catch errors in a particular step,
        ' allowing the rest of the scripts to run even if one step fails.
        Try

            ' The step's result is cast to Task; a step returning Nothing is not awaited, and a
            ' non-Task result throws inside the Try and is reported like any other step error.
            Dim tskStep As Task = DirectCast(_objSteps(CInt(_intStepPos)).Lambda.DynamicInvoke(), Task)
            If tskStep IsNot Nothing Then Await tskStep

        Catch objEx As System.Threading.Tasks.TaskCanceledException
            ' We just silently let any TaskCanceledException slide.
        Catch objEx As Exception
            ' DynamicInvoke wraps exceptions thrown by the step in a TargetInvocationException, so
            ' the inner message is the step's own.
            CtcService.PostMessage(CtcService.MessageCat.Error,
                        $"Runtime error occured in [{Me}] at step [{_objSteps(CInt(_intStepPos)).Name}]: {If(objEx.InnerException Is Nothing, objEx.Message, objEx.InnerException.Message)}")
        End Try

        ' If the stop flag has been raised, we quit promptly.
        If _blnStopReq Then
            ' The stop flag is checked only after a step finishes, so a stop takes effect between
            ' steps, and the position is left on the step that was running.
            _objCTS.Dispose() : _objCTS = Nothing
            _blnRunning = False : NotifyObjectChanged(Me)
            CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString()}] was stopped in step [{_objSteps(CInt(_intStepPos)).Name}].")
            Return
        ElseIf _intStepPos < _objSteps.Count - 1 Then
            _intStepPos = CUInt(_intStepPos + 1) : NotifyObjectChanged(Me)
            Await Task.Yield()
        Else ' We're at the end of the line.
            ' The position is reset before the loop check, so a script that completes also starts
            ' again from the first step. No pause is added here; any wait at the end belongs to
            ' the last step itself.
            _intStepPos = 0 : NotifyObjectChanged(Me)
            If Me.Loop Then
                Await Task.Yield()
            Else
                _objCTS.Cancel() ' Hopefully this will eliminate the race condition
                _objCTS.Dispose() : _objCTS = Nothing
                _blnRunning = False : NotifyObjectChanged(Me)
                CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString()}] completed normally.")
                Return
            End If
        End If ' A stop was requested
        Loop

    End Function

#End Region ' Script-SAFE

#End Region ' Methods and Subroutines

End Class ' StepScript
End Namespace
