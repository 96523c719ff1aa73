#Region " Imports "

Imports System.Threading

#End Region


Namespace Scripting


    Partial Public Module Scripting


#Region " Methods "

        ''' <summary>
        ''' Waits for a task to complete or for a delay to elapse, whichever comes first.
        ''' </summary>
        ''' <param name="lngDelay">The delay, in milliseconds.</param>
        ''' <param name="tskWork">The task to wait on.</param>
        ''' <param name="objCancel">(Optional) A CancellationToken object that can be used to abort the delay.</param>
        ''' <returns>True if the task ran to completion, False if the delay elapsed first.</returns>
        Public Async Function Delay(lngDelay As Long, tskWork As Task,
                                  Optional objCancel As CancellationToken = Nothing) As Task(Of Boolean)

            ' Values above Int32.MaxValue make CInt throw. A value of -1 waits without limit.
            Dim tskDelay As Task = Task.Delay(CInt(lngDelay), objCancel)
            Dim tskDone As Task = Await Task.WhenAny(tskWork, tskDelay)

            Select Case True
                ' When both tasks have finished, completion of the work wins and True is returned.
                Case tskWork.Status = TaskStatus.RanToCompletion
                    Return True
                Case tskDelay.Status = TaskStatus.RanToCompletion
                    Return False
                Case Else
                    ' Neither task ran to completion, so awaiting rethrows its fault or throws
                    ' TaskCanceledException.
                    Await tskDone
            End Select

        End Function


#End Region


    End Module


End Namespace
