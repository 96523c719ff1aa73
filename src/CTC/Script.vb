' A user script and the events it is bound to. The definition (enabled flag, bound events and VB
' source) is serialized only for definition content. Scripting compiles it into a class stored in
' ScriptClass, and the script is wired to component events when the CTC service starts and unwired
' when it stops. Execute runs the compiled class directly on the CTC service thread and queues it
' there from any other thread. Events are held in the nested EventsList, whose items are nested
' Event pairs of component and event name.
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports Microsoft.VisualBasic

Namespace CTC
<Serializable()> _
Public NotInheritable Class Script
    Inherits CtcObjectBase

    '------------------------------------------------------------------------------------------------------------------
    ' Defines a script.
    '------------------------------------------------------------------------------------------------------------------

    Private _blnEnabled As Boolean = True       ' Whether or not this script is enabled.
    ''' <summary>
    ''' Changed only through EventsList members, each of which runs CtcIsStartedException.Check
    ''' first.
    ''' </summary>
    Private _objBoundEvents As New EventsList    ' Strongly named events.
    Private _strScript As String = ""           ' A VB.NET script definition.
    ''' <summary>
    ''' Stays Nothing until Scripting.CompileScript binds, and is set back to Nothing by
    ''' Scripting.UnBindScript.
    ''' </summary>
    Private _objScriptClass As IScriptItem      ' Reference to the created script for if the scripts are bound.

    '------------------------------------------------------------------------------------------------------------------
    ' Object constructor and serialization.
    '------------------------------------------------------------------------------------------------------------------

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
        ByVal context As System.Runtime.Serialization.StreamingContext)

        MyBase.New(info, context)

        ' Each field is read in its own Try, so a stream lacking one key still restores the
        ' others. A missing key keeps the default, for example Enabled True and Script empty.
        Select Case CtcService.SerializationContent

            Case SerializationContent.Definition

                Try

                    _blnEnabled = info.GetBoolean("Enabled")

                Catch

                End Try

                Try

                    _objBoundEvents = CType(info.GetValue("BoundEvents", GetType(EventsList)), EventsList)

                Catch

                End Try

                Try

                    _strScript = info.GetString("Script")

                Catch

                End Try

            Case Else

                ' Nothing to do here.

        End Select

    End Sub

    Protected Overrides Sub OnDeserialization(ByVal sender As Object)

        Select Case CtcService.SerializationContent

            Case SerializationContent.Definition

                ' Re-parents the restored script to the service's Scripts collection before
                ' InitStoredState runs.
                _objParent = CtcService.Scripts
                MyBase.InitStoredState()

            Case SerializationContent.State

                ' Nothing to do here.

        End Select

    End Sub

    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, _
    Flags:= _
    Security.Permissions.SecurityPermissionFlag.SerializationFormatter)> _
    Protected Overrides Sub GetObjectData( _
        ByVal info As System.Runtime.Serialization.SerializationInfo, _
        ByVal context As System.Runtime.Serialization.StreamingContext)

        ' Base data is always written, but the script fields only for definition content. This
        ' matches the constructor, which reads them only then.
        MyBase.GetObjectData(info, context)

        If CtcService.SerializationContent = SerializationContent.Definition Then

            info.AddValue("Enabled", _blnEnabled)
            info.AddValue("BoundEvents", _objBoundEvents, GetType(EventsList))
            info.AddValue("Script", _strScript)

        End If

    End Sub

    ''' <summary>
    ''' Creates an empty, enabled script with no bound events.
    ''' </summary>
    Public Sub New()

    End Sub

    '------------------------------------------------------------------------------------------------------------------

    Public Overrides Sub DeleteSelf()

        MyBase.DeleteSelf()
        CtcService.Scripts.Remove(Me)

    End Sub

    Public Overrides Function ToString() As String

        Return "Script." & Me.Name

    End Function

    Friend Overrides Sub OnCtcServiceStart()

        ' ScriptClass is set only when scripts are compiled with binding; creating a delegate on
        ' it while it is Nothing would fail. A disabled script is not bound.
        If Scripting.IsScriptBound AndAlso _blnEnabled Then

            ' Establish handlers for defined events.  Only do this if the scripts are
            ' bound since the script event handler must be defined. 

            For Each objEvent As [Event] In _objBoundEvents
                ' OnCtcServiceStop unbinds only under the same test, with the same component, name
                ' and method. The enabled flag and the event list therefore need to stay unchanged
                ' between start and stop; the setters and EventsList changes each run
                ' CtcIsStartedException.Check first.
                objEvent.Component.BindScriptEvent(objEvent.Name, AddressOf Me.ScriptClass.Execute)
            Next

        End If

    End Sub

    Friend Overrides Sub OnCtcServiceStop()

        If Scripting.IsScriptBound AndAlso _blnEnabled Then

            For Each objEvent As [Event] In _objBoundEvents
                objEvent.Component.UnbindScriptEvent(objEvent.Name, AddressOf Me.ScriptClass.Execute)
            Next

        End If

    End Sub

    Public Property Enabled() As Boolean
        Get

            Return _blnEnabled

        End Get
        Set(ByVal value As Boolean)

            CtcIsStartedException.Check()
            _blnEnabled = value

        End Set
    End Property

    Public ReadOnly Property BoundEvents() As EventsList
        Get

            Return _objBoundEvents

        End Get
    End Property

    Public Property Script() As String
        Get

            Return _strScript

        End Get
        Set(ByVal value As String)

            CtcIsStartedException.Check()
            _strScript = value

        End Set
    End Property

    ''' <summary>
    ''' Assigned by Scripting.CompileScript from the compiled class named Script plus this script's
    ''' index in CtcService.Scripts.
    ''' </summary>
    Friend Property ScriptClass() As IScriptItem
        Get

            Return _objScriptClass

        End Get
        Set(ByVal value As IScriptItem)

            _objScriptClass = value

        End Set
    End Property

    Public Sub Execute(ByVal objSender As Object, ByVal objArgs As Object)

        ' Throws CtcNotStartedException before start. After start it returns silently while
        ' scripts are unbound, since ScriptClass is only assigned by binding.
        CtcNotStartedException.Check()

        If Not Scripting.IsScriptBound Then Exit Sub

        ' On the CTC thread the script runs at once. Elsewhere, a ScriptHandler delegate and the
        ' two arguments are wrapped in CmdInvokeDelegate and handed to CtcService.SubmitCmd, so
        ' the script runs when the service executes that command.
        If CtcService.IsCurrentThread Then

            Me.ScriptClass.Execute(objSender, objArgs)

        Else

            Dim delMethod As New ScriptHandler(AddressOf Me.ScriptClass.Execute)
            CtcService.SubmitCmd(New CmdInvokeDelegate(delMethod, New Object() {objSender, objArgs}))

        End If

    End Sub

    ''' <summary>
    ''' List of bound events backed by an ArrayList. Reading is open, while Clear, Add and Remove
    ''' each run CtcIsStartedException.Check first. Add does not reject duplicates.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class EventsList
        Implements IEnumerable

        Private _objEventsList As New ArrayList

        Public Sub New()

        End Sub

        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
            ByVal context As System.Runtime.Serialization.StreamingContext)

            ' Same rule as Script: the list is read only for definition content, and a missing
            ' entry keeps the empty list.
            If CtcService.SerializationContent = SerializationContent.Definition Then

                Try

                    _objEventsList = CType(info.GetValue("EventsList", GetType(ArrayList)), ArrayList)

                Catch

                End Try

            End If
        End Sub

        <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, _
        Flags:= _
        Security.Permissions.SecurityPermissionFlag.SerializationFormatter)> _
        Protected Sub GetObjectData( _
            ByVal info As System.Runtime.Serialization.SerializationInfo, _
            ByVal context As System.Runtime.Serialization.StreamingContext)

            If CtcService.SerializationContent = SerializationContent.Definition Then

                info.AddValue("EventsList", _objEventsList, GetType(ArrayList))

            End If

        End Sub

        Public ReadOnly Property Count() As Integer
            Get

                Return _objEventsList.Count

            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

            Return _objEventsList.GetEnumerator

        End Function

        Public Sub Clear()

            CtcIsStartedException.Check()
            _objEventsList.Clear()

        End Sub

        Public Sub Add(ByVal objEvent As [Event])

            CtcIsStartedException.Check()
            _objEventsList.Add(objEvent)

        End Sub

        Public Sub Remove(ByVal objEvent As [Event])

            CtcIsStartedException.Check()
            ' ArrayList.Remove uses Event.Equals, so a new Event with the same component and name
            ' removes the first stored match. No match leaves the list unchanged.
            _objEventsList.Remove(objEvent)

        End Sub

    End Class

    ''' <summary>
    ''' One bound event: the component that raises it and the event name passed to its
    ''' BindScriptEvent and UnbindScriptEvent.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class [Event]

        Private _objComponent As ISupportsScriptEvents
        Private _strName As String

        Friend Sub New(ByVal objComponent As ISupportsScriptEvents, ByVal strName As String)

            _objComponent = objComponent
            _strName = strName

        End Sub

        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
            ByVal context As System.Runtime.Serialization.StreamingContext)

            ' Each value has its own Try, so a missing Component or Name leaves Nothing in that
            ' field.
            If CtcService.SerializationContent = SerializationContent.Definition Then

                Try

                    _objComponent = info.GetValue("Component", GetType(ISupportsScriptEvents))

                Catch

                End Try

                Try

                    _strName = info.GetString("Name")

                Catch

                End Try

            End If

        End Sub

        <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, _
        Flags:= _
        Security.Permissions.SecurityPermissionFlag.SerializationFormatter)> _
        Protected Sub GetObjectData( _
            ByVal info As System.Runtime.Serialization.SerializationInfo, _
            ByVal context As System.Runtime.Serialization.StreamingContext)

            If CtcService.SerializationContent = SerializationContent.Definition Then

                info.AddValue("Component", _objComponent, GetType(ISupportsScriptEvents))
                info.AddValue("Name", _strName)

            End If

        End Sub

        ''' <summary>
        ''' The setter is Friend, so only the library changes the pair after construction.
        ''' </summary>
        Public Property Component() As ISupportsScriptEvents
            Get

                Return _objComponent

            End Get
            Friend Set(ByVal value As ISupportsScriptEvents)

                _objComponent = value

            End Set
        End Property

        Public Property Name() As String
            Get

                Return _strName

            End Get
            Friend Set(ByVal value As String)

                _strName = value

            End Set
        End Property

        Public Overrides Function Equals(ByVal obj As Object) As Boolean

            If TypeOf obj Is [Event] Then

                Dim objEvent As [Event] = obj

                ' Components match by reference and names by VB string comparison. Anything that
                ' is not an Event, including Nothing, is unequal.
                If objEvent.Component Is _objComponent And objEvent.Name = _strName Then

                    Return True

                End If

                Return False

            Else

                Return False

            End If

        End Function

    End Class

End Class
End Namespace
