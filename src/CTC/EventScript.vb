Imports RRAutoLib.Scripting

Namespace CTC

  ''' <summary>
  ''' Represents a CTC event script. Its code runs when one of the object events it is bound to is
  ''' raised; the event's ScriptEventArgs is passed as e.
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class EventScript : Inherits CtcObjectBase : Implements IScript

    Private _blnEnabled As Boolean = True
    Private _strScript As String = ""
    Private _objEventBindings As New List(Of EventBinding)

#Region "Serialization"
    Public Sub New()
      MyBase.New()
    End Sub
    Protected Sub New(info As Runtime.Serialization.SerializationInfo,
                      context As Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
      If CtcService.SerializationContent = SerializationContent.Definition Then
        _blnEnabled = info.GetBoolean("Enabled")
        _strScript = info.GetString("Script")
        _objEventBindings = info.GetValue("EventBindings", GetType(List(Of EventBinding)))
      End If
    End Sub
    Friend Overrides Sub Initialize()
      MyBase.Initialize()
      If CtcService.SerializationContent = SerializationContent.Definition Then
        InitStoredState()
      End If
    End Sub
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand,
                                             Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)>
    Protected Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo,
                                          context As Runtime.Serialization.StreamingContext)
      MyBase.GetObjectData(info, context)
      If CtcService.SerializationContent = SerializationContent.Definition Then
        info.AddValue("Enabled", _blnEnabled)
        info.AddValue("Script", _strScript)
        info.AddValue("EventBindings", _objEventBindings)
      End If
    End Sub
#End Region

    Public Overrides Sub DeleteSelf()
      MyBase.DeleteSelf()
      CtcService.EventScripts.Remove(Me)
    End Sub

    Public Overrides Function ToString() As String
      Return "EventScript." & Name
    End Function

#Region "Script"
    ''' <summary>
    ''' Specifies if this script is enabled. Only enabled scripts are compiled and bound.
    ''' </summary>
    Public Property Enabled As Boolean
      Get
        Return _blnEnabled
      End Get
      Set(value As Boolean)
        If CtcService.EventScripts.Contains(Me) Then CtcIsStartedException.Check()
        _blnEnabled = value
      End Set
    End Property

    ''' <summary>
    ''' The body of the script's handler.
    ''' </summary>
    Public Property Script As String Implements IScript.Script
      Get
        Return _strScript
      End Get
      Set(value As String)
        If CtcService.EventScripts.Contains(Me) Then CtcIsStartedException.Check()
        _strScript = value
      End Set
    End Property

    ''' <summary>
    ''' The object events this script is bound to when the service starts.
    ''' </summary>
    Public ReadOnly Property EventBindings As List(Of EventBinding)
      Get
        Return _objEventBindings
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Binds an event script to the event named EventName of Owner.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EventBinding
      Public Property Owner As ISupportsScriptEvents
      Public Property EventName As String
    End Class

  End Class

End Namespace
