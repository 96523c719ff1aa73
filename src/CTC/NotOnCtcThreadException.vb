Imports System.Reflection

Namespace CTC
''' <summary>
''' This exception thrown if a method is called on the wrong thread.
''' </summary>
Friend NotInheritable Class NotOnCtcThreadException
  Inherits ApplicationException

#Region "Constructors "
  Friend Sub New(strMessage As String)
    _strMessage = strMessage
  End Sub
#End Region

#Region "Methods "
  ' Not Thread Safe; needs to be called within thread
  Friend Shared Function Check() As Boolean
    If Not CtcService.IsCurrentThread Then
      ' Frame 1 is the method that called Check, so the message names that caller rather than
      ' Check itself.
      Dim method As MethodBase = New StackTrace().GetFrame(1).GetMethod
      Throw New NotOnCtcThreadException(String.Format("Must call [{0}] on the CtcService thread.", method.DeclaringType.Name & "." & method.Name))
    End If
    ' Only reached on the CtcService thread; the result is always False.
    Return False
  End Function
#End Region

#Region "Properties "
  Public Overrides ReadOnly Property Message() As String
    Get
      Return _strMessage
    End Get
  End Property
#End Region

#Region "Fields "
  Private _strMessage As String
#End Region
End Class
End Namespace
