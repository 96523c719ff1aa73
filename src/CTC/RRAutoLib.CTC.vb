' Defines the server-side accessory object, which is built from its configuration row and changes
' state through a state manager. The state manager is not serialized, so OnPostDeserialized must
' run before States or SetState are used; it rebuilds the manager from the "States" definition
' node, or with Nothing when that node is absent. SetState always validates before it performs,
' and it reports the combined outcome as one Boolean.
#If SERVER Then

Imports System.Threading.Tasks
Imports RRAutoLib.Scripting

Namespace CTC


    <Serializable()> _
    Public NotInheritable Class Accessory
        Inherits CtcObjectBase
        Implements IPkStates, ISupportsScriptEvents

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Registers the object under the accessories table with its configuration and owning CTC
        ''' instance.
        ''' </summary>
        Friend Sub New(ByVal cfg As AccessoryConfig, ByVal ctc As CtcMain)
            Me.InitializeObject(AccessoryConfig.AccessoriesTableName, cfg, ctc)
        End Sub

        ''' <summary>
        ''' Left out of serialization, so after deserialization this stays Nothing until
        ''' OnPostDeserialized rebuilds it.
        ''' </summary>
        <NonSerialized()> _
        Private _objStates As PkStateManager

        Public ReadOnly Property States() As PkStateManager Implements IPkStates.States
            Get
                Return Me._objStates
            End Get
        End Property

        Public Async Function SetState( _
                                        ByVal strStateName As String, _
                                        ByVal dctScriptAccessory As Scripting.ScriptAccessoryList, _
                                        ByVal tl As TrafficLocks.TrafficLock _
                                        ) As Task(Of Boolean) Implements IPkStates.SetState

            Dim res = Await Me._objStates.SetStateValidate(strStateName, tl, dctScriptAccessory)

            ' Perform runs only after a successful validation, so a rejected state name or lock
            ' leaves the accessory unchanged and returns False.
            If res Then
                res = Await Me._objStates.SetStatePerform(strStateName, False, dctScriptAccessory)
            End If

            Return res
        End Function


        Friend Overrides Sub OnPostDeserialized()

            ' The base call must come first, because DefinitionNodes is read straight afterwards.
            MyBase.OnPostDeserialized()

            If MyBase.DefinitionNodes.ContainsKey("States") Then
                Me._objStates = New PkStateManager(Me, MyBase.DefinitionNodes("States"))
            Else
                Me._objStates = New PkStateManager(Me, Nothing)
            End If

        End Sub

    End Class


End Namespace

#End If
