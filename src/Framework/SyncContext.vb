' Marshals delegate calls to the thread that created the instance by capturing that thread's WPF
' Dispatcher. Invoke waits for the call, while BeginInvoke queues it and returns.
Imports System.Threading
Imports System.Windows.Threading
Imports RRAutoLib.CTC

Namespace Framework
Public Class SyncContext

    '------------------------------------------------------------------------------------------------------------------
    ' Abstraction for synchronized method calls.
    '------------------------------------------------------------------------------------------------------------------

    Private _objDispatcher As Dispatcher       ' Dispatcher to use for cross-thread comms.

    '------------------------------------------------------------------------------------------------------------------

    Public Sub New()

        ' CurrentDispatcher creates a dispatcher for this thread if it has none, so construct the
        ' instance on the target thread, such as the UI thread.
        _objDispatcher = Dispatcher.CurrentDispatcher()

    End Sub

    Public Overridable ReadOnly Property OnSyncThread() As Boolean
        Get

            ' Callers can test this to call a method directly instead of marshaling it.
            Return _objDispatcher.Thread Is Thread.CurrentThread

        End Get
    End Property

    Public Overridable Sub Invoke(ByVal delMethod As [Delegate], ByVal objArgs As Object())

        _objDispatcher.Invoke(delMethod, objArgs)

    End Sub

    Public Overridable Sub BeginInvoke(ByVal delMethod As [Delegate], ByVal objArgs As Object())

        _objDispatcher.BeginInvoke(delMethod, objArgs)

    End Sub

End Class
End Namespace
