Namespace Simulation.Timing

    ''' <summary>
    ''' The cars' timing: the seconds a car takes per floor. ElevatorMonitor reads it for response
    ''' times; ElevatorTrafficSystem's parameters (Lk63.f7BSd9m.ModelParameters) are the same object, their i this value.
    ''' </summary>
    Friend Class ElevatorTiming
        Public SecondsPerFloor As Double
    End Class

End Namespace

Namespace Lk63.f7BSd9m

    ''' <summary>
    ''' ElevatorTrafficSystem's model parameters (its field U).
    ''' </summary>
    Friend NotInheritable Class ModelParameters
        Inherits Simulation.Timing.ElevatorTiming

        ' v: value per hour of day; a: weights by name; q: training rounds; U: relative tolerance of a
        ' correct prediction.
        Public v As Dictionary(Of TimeSpan, Double)
        Public a As Dictionary(Of String, Double)
        Public q As Integer
        Public U As Double

        ' i: seconds per floor, stored as SecondsPerFloor, so AdjustSpeedForLoad's changes reach ElevatorMonitor.
        Public Property i As Double
            Get
                Return SecondsPerFloor
            End Get
            Set(value As Double)
                SecondsPerFloor = value
            End Set
        End Property
    End Class

End Namespace
