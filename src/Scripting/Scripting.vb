Option Explicit On
Option Strict On
Imports System.Threading

Namespace Scripting
''' <summary>
''' Holds extension methods; CancellableReset extends Task, so it is called as
''' tskCancel.CancellableReset(timeout, token).
''' </summary>
Public Module Scripting

    ''' <summary>
    '''  Creates a <see cref="Task">Task</see> that completes when either a
    '''  specified <paramref name="tskCancel">task</paramref> completes (indicating
    '''  some sort of cancellation event) or the specified <paramref name="intTimeout">
    '''  timeout</paramref> expires.
    ''' </summary>
    ''' <param name="tskCancel">
    '''  The <see cref="Task">Task</see> whose completion indicates that a cancellation
    '''  event has taken place (e.g. that an operation has completed successfully or
    '''  been canceled).
    ''' </param>
    ''' <param name="intTimeout">
    '''  The length of time (in milliseconds) after which the <see cref="Task">Task</see>
    '''  returned by this method is completed if no cancellation event has occurred and
    '''  completed.
    ''' </param>
    ''' <param name="csTask">
    '''  The <see cref="CancellationToken">cancellation token</see> for the <see
    '''  cref="Task">Task</see> that this method spawns.
    ''' </param>
    ''' <returns>
    '''  A <see cref="Task">Task</see> which has either of the following two outcomes:
    '''  <list type="number">
    '''   <item>
    '''    A value of <c>True</c> if whatever condition is being awaited of canceled
    '''    by some other task has occured.  This may be one of the following:
    '''    <list type="number">
    '''     <item>
    '''      The pre-existing <see cref="Task">task</see> specified by the <paramref name="tskCancel"/>
    '''      parameter has completed.  Common scenarios include:
    '''      <list type="table">
    '''       <listheader>
    '''        <term>Event</term>
    '''        <description>Cause</description>
    '''       </listheader>
    '''       <item>
    '''        <term>occupancy sense</term>
    '''        <description>Whatever condition was being awaited—e.g. occupancy
    '''        toggled on—has actually occurred.</description>
    '''       </item>
    '''       <item>
    '''        <term>unoccupancy sense</term>
    '''        <description>Whatever condition was being awaited—e.g. occupancy
    '''        toggled off—has actually occurred.</description>
    '''       </item>
    '''       <item>
    '''        <term>manual intervention</term>
    '''        <description>An operator action that makes the awaited condition
    '''        untenable (or irrelevant)—e.g. by flipping a switch's points using
    '''        the control panel's point control.</description>
    '''       </item>
    '''       <item>
    '''        <term>navigation failure</term>
    '''        <description>A locomotive failed to assert occupany on a block
    '''        within its expected time window.  This is typically caused by the
    '''        train in question encoutering a block that has been cut.</description>
    '''       </item>
    '''      </list>
    '''      <note>For the sake of efficiency, <see cref="CtcObject">CTC
    '''      objects</see> that spawn often-awaited tasks should implement some sort
    '''      of event-like mechanism to spawn their asynchronous tasks.</note>
    '''     </item>
    '''     <item>
    '''      The specified <paramref name="intTimeout">timeout</paramref> has
    '''      expired before the relevant condition had occurred or been canceled
    '''      by some other operation.
    '''     </item>
    '''    </list>
    '''   </item>
    '''   <item>
    '''    A value of <c>False</c> if the specified <paramref name="intTimeout">
    '''    timeout</paramref> has expired before the relevant condition had occurred
    '''    or been canceled by the completion of some other task (such as manual
    '''    intervention or a navigation failure).
    '''   </item>
    '''  </list>
    ''' </returns>
    ''' <remarks>
    '''  The spawned task does not complete—and hence return a value of <c>True</c>
    '''  until a timeout or cancellation request has been issued and it has shut down
    '''  successfully.  This gives the specified cancellation task the opportunity to
    '''  release all resources used and to negotiate shutdown with any other tasks
    '''  that might be dependent on the current cancellation task.
    ''' </remarks>
    <Runtime.CompilerServices.Extension>
    Public Async Function CancellableReset(
        tskCancel As Task,
        intTimeout As UInteger,
        csTask As CancellationToken) As Task(Of Boolean)

        ' Under Visual Basic's default overflow checking, CInt throws OverflowException for
        ' timeouts above Integer.MaxValue (2147483647 ms). A timeout of 0 completes at once.
        ' Canceling csTask cancels only this delay, never tskCancel.
        Dim tskTimeout As Task = Task.Delay(CInt(intTimeout), csTask)
        Dim objTasks As Task() = {tskCancel, tskTimeout}
        ' WhenAny itself does not throw; it yields the first task to finish, whether it ran to
        ' completion, faulted or was canceled.
        Dim tskFirstToComplete As Task = Await Task.WhenAny(objTasks)
        Select Case True
            ' tskCancel is tested first, so if both tasks have finished by this point, True wins.
            ' Only RanToCompletion counts: a faulted or canceled tskCancel does not return True.
            Case tskCancel.Status = TaskStatus.RanToCompletion : Return True
                ' One that may not be immediately obvious is if the cancellation task
                ' has been canceled as a result of manual intervention.  This may put the
                ' component into a state where resumption of the current operation is
                ' possible (if the shutdown is due to manual interventiopn) but unlikely
                ' (if the stopping condition is the expiration of the timeout).

            Case tskTimeout.Status = TaskStatus.RanToCompletion : Return False
            ' Reached only when neither task has run to completion, so the first to finish faulted
            ' or was canceled, for example the delay canceled through csTask. Awaiting it
            ' rethrows, so this branch ends in an exception (TaskCanceledException for a canceled
            ' delay) and never returns a value.
            Case Else
                ' We now wait either:
                '  1) for the task to complete or for the timeout to expire, or
                '  2) for the cancellation token to go false to indicate cancellation
                Await tskFirstToComplete

        End Select

    End Function

End Module
End Namespace
