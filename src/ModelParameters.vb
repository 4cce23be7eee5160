Namespace Simulation.Timing

    ''' <summary>
    ''' The cars' timing: the seconds a car takes per floor. ElevatorMonitor reads it for response
    ''' times; ElevatorTrafficSystem's parameters (Lk63.f7BSd9m.ModelParameters) are the same object.
    ''' </summary>
    Friend Class ElevatorTiming
        Public SecondsPerFloor As Double
    End Class

End Namespace

Namespace Lk63.f7BSd9m

    ''' <summary>
    ''' ElevatorTrafficSystem's model parameters (its field modelParameters).
    ''' </summary>
    Friend NotInheritable Class ModelParameters
        Inherits Simulation.Timing.ElevatorTiming

        Public HourlyFactors As Dictionary(Of TimeSpan, Double)
        Public FlowWeights As Dictionary(Of String, Double)
        Public TrainingRounds As Integer
        ' The relative error a prediction may have and still count as correct.
        Public PredictionTolerance As Double
    End Class

End Namespace
