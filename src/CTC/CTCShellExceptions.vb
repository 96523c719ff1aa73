' Exceptions that guard CTC calls. CtcNotStartedException and CalledOnCtcThreadException each
' offer a shared Check that a member calls at its start. Check throws when the service is not
' started, or when it runs on the CTC service thread. Check reads the call stack to name the
' member that called it, so the message needs no argument. InvalidPropertyValueException builds
' its text from a property name and its allowed values.
Imports System.Reflection
Imports System.Diagnostics
Imports System

Namespace CTC
Public NotInheritable Class CtcNotStartedException
    Inherits ApplicationException

    Private _strMessage As String

    ''' <summary>
    ''' Friend, so only the library raises it. The text is kept here rather than passed to the base
    ''' constructor, which is why Message is overridden.
    ''' </summary>
    Friend Sub New(ByVal strMessage As String)

        _strMessage = strMessage

    End Sub

    Friend Shared Function Check() As Boolean

        If Not CtcService.IsStarted Then
            Dim objCurrentStackTrace As New StackTrace
            ' Frame 0 is Check itself, so frame 1 is the guarded member. When Script.Execute calls
            ' Check before start, the message reads "Calling [Script.Execute] is not allowed...".
            Dim objCurrentMethod As MethodBase = objCurrentStackTrace.GetFrame(1).GetMethod
            Dim strMessage As String = String.Format("Calling [{0}] is not allowed. The CTC service must be " & _
                "started to perform this action.", _
                objCurrentMethod.DeclaringType.Name & "." & objCurrentMethod.Name)
            Throw New CtcNotStartedException(strMessage)
        End If

    End Function

    Public Overrides ReadOnly Property Message() As String
        ' A simple overrides of the Message property.
        Get

            Return _strMessage

        End Get
    End Property

End Class

Public NotInheritable Class CalledOnCtcThreadException
    Inherits ApplicationException

    Private _strMessage As String

    Friend Sub New(ByVal strMessage As String)

        _strMessage = strMessage

    End Sub

    Friend Shared Function Check() As Boolean

        ' Thrown for calls made from the CTC service thread itself; CtcSyncContext.OnSyncThread
        ' uses the same test.
        If CtcService.IsCurrentThread() Then
            Dim objCurrentStackTrace As New StackTrace
            Dim objCurrentMethod As MethodBase = objCurrentStackTrace.GetFrame(1).GetMethod
            Dim strMessage As String = String.Format("Calling [{0}] on the CtcService thread is not allowed.", _
                objCurrentMethod.DeclaringType.Name & "." & objCurrentMethod.Name)
            Throw New CalledOnCtcThreadException(strMessage)
        End If

    End Function

    Public Overrides ReadOnly Property Message() As String
        ' A simple overrides of the Message property.
        Get

            Return _strMessage

        End Get
    End Property

End Class

''' <summary>
''' _strProperty holds the property name. For "Mode" with allowed "A, B", Message gives "Value given
''' for [Mode] is not valid." and, on a new line, "Valid values: [A, B]."
''' </summary>
Public NotInheritable Class InvalidPropertyValueException
    Inherits ApplicationException

    Private _strProperty As String
    Private _strAllowedValues As String

    Public Sub New(ByVal strProperty As String, _
        ByVal strAllowedValues As String)

        _strProperty = strProperty
        _strAllowedValues = strAllowedValues

    End Sub


    Public Overrides ReadOnly Property Message() As String

        Get

            Return String.Format("Value given for [{0}] is not valid." & Environment.NewLine & _
                "Valid values: [{1}].", _
                _strProperty, _strAllowedValues)

        End Get
    End Property

End Class

End Namespace
