Imports System.Runtime.Serialization

Namespace CTC

    ''' <summary>
    ''' A block of the layout, occupied when its sensor is on.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class Block
        Inherits CtcObjectBase

        ''' <summary>
        ''' The sensor whose on state marks the block occupied. It belongs to the definition, so a
        ''' State save or load leaves it untouched.
        ''' </summary>
        Private _objSensor As Sensor

        Public Sub New()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
            ' A State stream carries only the ID read by the base constructor. The sensor is read
            ' back only for a Definition load.
            If CtcService.SerializationContent = SerializationContent.Definition Then
                _objSensor = DirectCast(info.GetValue("Sensor", GetType(Object)), Sensor)
            End If
        End Sub

        Protected Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)
            If CtcService.SerializationContent = SerializationContent.Definition Then
                ' The key must match the one the serialization constructor reads.
                info.AddValue("Sensor", _objSensor)
            End If
        End Sub

        ''' <summary>
        ''' Tracks of this block lose it before it leaves the Blocks list.
        ''' </summary>
        Public Overrides Sub DeleteSelf()
            ' The base call throws while the service is started, so nothing below runs in a
            ' running layout.
            MyBase.DeleteSelf()
            ' Tracks are unlinked first, so no track keeps pointing at a block that has left the
            ' list.
            For Each objTrack As Track In CtcService.Tracks
                If objTrack.Block Is Me Then objTrack.Block = Nothing
            Next
            CtcService.Blocks.Remove(Me)
        End Sub

        Public Overrides Function ToString() As String
            Return "Block." & Name
        End Function

        Public Property Sensor As Sensor
            Get
                Return _objSensor
            End Get
            Set(value As Sensor)
                ' The started check applies only to a block already in the Blocks list. A block
                ' not yet added can be given a sensor at any time.
                If CtcService.Blocks.Contains(Me) Then CtcIsStartedException.Check()
                _objSensor = value
            End Set
        End Property

    End Class

End Namespace
