Namespace CTC

    ''' <summary>
    ''' A cell on the layout grid.
    ''' </summary>
    <Serializable()>
    Public Structure Location

        Private _intX As Integer
        Private _intY As Integer

        Public Sub New(intX As Integer, intY As Integer)
            _intX = intX
            _intY = intY
        End Sub

        Public ReadOnly Property X As Integer
            Get
                Return _intX
            End Get
        End Property

        Public ReadOnly Property Y As Integer
            Get
                Return _intY
            End Get
        End Property

    End Structure

    ''' <summary>
    ''' An object placed at a Location.
    ''' </summary>
    Public Interface ILocation
        Property Location As Location
    End Interface

    ''' <summary>
    ''' An object whose state is a PkStatesList.
    ''' </summary>
    Public Interface IPkStates
        ReadOnly Property States As PkStatesList
        ReadOnly Property State As PkStatesList.State
    End Interface

    ''' <summary>
    ''' An object operated from the switchboard by press and release.
    ''' </summary>
    Public Interface ISwBrdOperable
        Function Press(Optional sctCancelToken As Threading.CancellationToken = Nothing) As Task(Of Boolean)
        Function Release(Optional sctCancelToken As Threading.CancellationToken = Nothing) As Task(Of Boolean)
    End Interface

    ''' <summary>
    ''' An object drawn on the top layer of the switchboard.
    ''' </summary>
    Public Interface ITopLayer
    End Interface

    ''' <summary>
    ''' A command executed on the CTC thread.
    ''' </summary>
    Friend Interface ICmdExecute
        Sub Execute()
    End Interface

End Namespace

Namespace Scripting

    ''' <summary>
    ''' An object whose script events can be bound to event scripts.
    ''' </summary>
    Public Interface ISupportsScriptEvents
        ReadOnly Property ScriptEventBinder As ScriptEventBinder
    End Interface

End Namespace
