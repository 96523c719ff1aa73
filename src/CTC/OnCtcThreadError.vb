' Defines three exceptions, each guarding one CtcService condition: called while the service is
' stopped, while it is started, or on the service's own thread. Each Shared Check throws its
' exception when its condition holds, naming the method that called Check. When the condition does
' not hold, Check returns False. Each Message override returns the text given to that exception's
' constructor.
Namespace CTC
Public NotInheritable Class CtcIsStoppedException : Inherits ApplicationException
    Private _strMessage As String
    Friend Sub New(strMessage As String)
        _strMessage = strMessage
    End Sub
    Friend Shared Function Check() As Boolean
        If Not CtcService.IsStarted Then
            ' Frame 0 is Check itself, so frame 1 is the method that called Check, and its
            ' declaring type and name form the bracketed part of the message.
            Dim objCallingMethod As Reflection.MethodBase = New Diagnostics.StackTrace().GetFrame(1).GetMethod
            Throw New CtcIsStoppedException($"Can not call [{objCallingMethod.DeclaringType.Name}.{objCallingMethod.Name}] if CtcService is stopped.")
        End If
        ' Reached only when the guard passes, so Check either returns False or throws. It never
        ' returns True.
        Return False
    End Function
    ''' <summary>
    ''' Returns the text stored by the constructor, which is not passed on to the base exception.
    ''' </summary>
    Public Overrides ReadOnly Property Message As String
        Get
            Return _strMessage
        End Get
    End Property
End Class
Public NotInheritable Class CtcIsStartedException : Inherits ApplicationException
    Private _strMessage As String
    Friend Sub New(strMessage As String)
        _strMessage = strMessage
    End Sub
    Friend Shared Function Check() As Boolean
        If CtcService.IsStarted Then
            Dim objCallingMethod As Reflection.MethodBase = New Diagnostics.StackTrace().GetFrame(1).GetMethod
            Throw New CtcIsStartedException($"Can not call [{objCallingMethod.DeclaringType.Name}.{objCallingMethod.Name}] if CtcService is started.")
        End If
        Return False
    End Function
    Public Overrides ReadOnly Property Message As String
        Get
            Return _strMessage
        End Get
    End Property
End Class
Public NotInheritable Class OnCtcThreadException : Inherits ApplicationException
    Private _strMessage As String
    Friend Sub New(strMessage As String)
        _strMessage = strMessage
    End Sub
    Friend Shared Function Check() As Boolean
        ' Unlike the other two checks, this one depends on which thread makes the call rather than
        ' on whether the service is running.
        If CtcService.IsCurrentThread Then
            Dim objCallingMethod As Reflection.MethodBase = New Diagnostics.StackTrace().GetFrame(1).GetMethod
            Throw New OnCtcThreadException($"Can not call [{objCallingMethod.DeclaringType.Name}.{objCallingMethod.Name}] on the CtcService thread.")
        End If
        Return False
    End Function
    Public Overrides ReadOnly Property Message As String
        Get
            Return _strMessage
        End Get
    End Property
End Class
End Namespace
