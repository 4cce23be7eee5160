Imports System.Threading

Partial Friend NotInheritable Class ElevatorTrafficSystem

#Region "Global Variables"
    Private flowHistory As IDictionary(Of Date, Integer)
    Private elevatorFloors As List(Of Integer)
    Private extraState As Object
    Private elevatorStates As IDictionary(Of Integer, String)
    Private loadScale As Double
    Private numFloors As Integer
    Private numLanes As Integer
    Private maxDailyDeliveries As Integer
    Private traffic As Object
    Private modelParameters As Lk63.f7BSd9m.ModelParameters = New Lk63.f7BSd9m.ModelParameters
    Private monitor As ElevatorMonitor

    Public Sub New()
        ' Kept newest first, whatever order the readings come in, so Take gives the latest.
        flowHistory = New SortedDictionary(Of Date, Integer)(Comparer(Of Date).Create(Function(first, second) second.CompareTo(first)))
        elevatorFloors = New List(Of Integer)
        extraState = New Object()
        modelParameters.HourlyFactors = New Dictionary(Of TimeSpan, Double)
        ' Its Keys is a copy, so the loops over elevatorStates.Keys may set a car's status while they walk them.
        elevatorStates = New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, String)
        modelParameters.FlowWeights = New Dictionary(Of String, Double)

        ' A building of 40 floors (GetRandomFloor and DistributeIdleElevators send cars up to 40)
        ' with 4 cars of 20 passengers. GeneratePassengerCount gives 0 to 25 * 4 - 1 passengers, the range GenerateFlowHistory gives.
        numFloors = 40
        numLanes = 4
        maxDailyDeliveries = 25
        elevatorCapacity = 20
        ' The weighted sum PredictFlow takes reaches about 58 (Saturday, 24 h, flows of 99), so loadScale = 1.7
        ' makes it read as a load in percent.
        loadScale = 1.7
        learningRate = 0.1
        modelParameters.SecondsPerFloor = 2.5
        modelParameters.PredictionTolerance = 0.1
        modelParameters.TrainingRounds = 5
        g = New System.IO.Abstractions.FileSystem().File
        fileSystem = g
        fileStore = g
        reportWriter = g
        InitializeElevatorsAndModel()
        monitor = New ElevatorMonitor(Me, elevatorFloors, elevatorStates, numLanes, g, modelParameters)
    End Sub
#End Region

#Region "Timer Methods"
    Sub InitializeElevatorsAndModel()
        For index As Integer = 1 To numLanes
            elevatorFloors.Add(1)
            elevatorStates.Add(index, "IDLE")
        Next

        For hour As Integer = 0 To 23
            modelParameters.HourlyFactors.Add(New TimeSpan(hour, 0, 0), 0.0)
        Next

        modelParameters.FlowWeights.Add("time_of_day", 0.3)
        modelParameters.FlowWeights.Add("day_of_week", 0.2)
        modelParameters.FlowWeights.Add("historical_flow", 0.4)
        modelParameters.FlowWeights.Add("recent_trends", 0.1)
    End Sub

    Sub GenerateFlowHistory()
        Dim startTime As DateTime = DateTime.Now
        For index As Integer = 1 To 1000 Step 1
            'Shift back by 15 minutes on each iteration
            Dim readingTime As DateTime = startTime.AddMinutes(-index * 15)
            Dim value As Integer = Math.Floor(Rnd() * 100)

            flowHistory.Add(readingTime, value)
        Next
    End Sub
#End Region

#Region "Get Delivery Rates"
    Function GetMeanRecentFlow(ByVal count As Integer) As Double
        'Get N number of flow rates from current database (traffic) and find average
        Dim flows = flowHistory.Take(count)
        Dim flowSum As Integer = 0
        Dim index As Integer = 0

        For Each flow In flows
            flowSum += flow.Value
            index += 1
        Next

        Dim mean As Double
        ' An empty history gives a mean of 0, not a division by zero.
        If index > 0 Then
            mean = flowSum / index
        Else
            mean = 0
        End If

        Return mean
    End Function


    Sub RunTrainingRounds()
        Dim roundCount = modelParameters.TrainingRounds

        For round = 1 To roundCount
            For Each entry In flowHistory
                'apply time factor to find adjusted weight
                Dim adjustedWeight As Double = PredictFlow(entry.Key)
                Dim flow As Double = entry.Value
            Next
        Next

    End Sub

#End Region

#Region "Find Mean Flow"
    Function PredictFlow(ByVal predictionTime As DateTime) As Double
        Dim clockTime = predictionTime.TimeOfDay

        ' DayOfWeek runs from Sunday = 0 to Saturday = 6.
        Dim dayWeight As Double = modelParameters.FlowWeights("day_of_week") * predictionTime.DayOfWeek
        Dim timeWeight As Double = modelParameters.FlowWeights("time_of_day") * (clockTime.TotalHours)
        Dim historicTrafficWeight As Double = modelParameters.FlowWeights("historical_flow") * GetMeanRecentFlow(10)
        Dim recentTrafficWeight As Double = modelParameters.FlowWeights("recent_trends") * GetMeanRecentFlow(5)

        Return ((dayWeight + timeWeight + historicTrafficWeight + recentTrafficWeight) * loadScale)
    End Function
#End Region

#Region "Calculation Methods"
    Private Sub UpdateWeights(ByVal flowRate As Double, ByVal startTime As Date)
        modelParameters.FlowWeights("day_of_week") += loadScale * flowRate * startTime.DayOfWeek
        modelParameters.FlowWeights("time_of_day") += loadScale * flowRate * startTime.TimeOfDay.TotalHours
        modelParameters.FlowWeights("historical_flow") += loadScale * flowRate * GetMeanRecentFlow(10)
        modelParameters.FlowWeights("recent_trends") += loadScale * flowRate * GetMeanRecentFlow(5)
    End Sub
#End Region

#Region "Position Functions"

    Sub MoveToPredictedFloors()
        ' Each move sleeps before returning, so elevators move one after another, not together.
        For Each index As Integer In elevatorStates.Keys
            Dim targetFloor = PredictNextFloor(index)
            MoveElevator(index, targetFloor)
        Next

    End Sub

    Function PredictNextFloor(ByVal elevatorId As Integer) As Integer
        ' Elevator numbers start at 1 but the floor list is zero-based, so subtract 1.
        Dim currentFloor As Integer = elevatorFloors(elevatorId - 1)

        Dim predictedLoad As Double = PredictFlow(DateTime.Now)
        ' The factor is read as a percentage of the building height, then clamped to 1..numFloors.
        ' With a factor of 45 and 20 floors, Floor(45 * 20 / 100) gives floor 9. A factor below 5
        ' gives floor 0, which is raised to 1.
        Dim floor As Integer = Math.Floor(predictedLoad * numFloors / 100)
        Dim nextFloor = Math.Max(1, Math.Min(numFloors, floor))

        Return nextFloor
    End Function

    Sub MoveElevator(ByVal elevatorId As Integer, ByVal floor As Integer)
        Dim currentFloor As Integer = elevatorFloors(elevatorId - 1)
        ' The car shows MOVING while it travels and then its status from before (EMERGENCY,
        ' MAINTENANCE, OVERLOADED... stay until their job sets them back).
        Dim status As String = elevatorStates(elevatorId)
        elevatorStates(elevatorId) = "MOVING"

        Dim travelSeconds As Double = Math.Abs(floor - currentFloor) * modelParameters.SecondsPerFloor
        ' Travel time is the floors crossed times SecondsPerFloor, in seconds. For example, 3 floors at 2
        ' gives a 6000 ms sleep, which blocks the calling thread.
        Thread.Sleep(travelSeconds * 1000)

        elevatorFloors(elevatorId - 1) = floor
        elevatorStates(elevatorId) = status
    End Sub
#End Region

#Region "Transactions"

    Sub RunFlowRecorder()
        Do While True
            Dim deliveries As Integer = GeneratePassengerCount()
            flowHistory.Add(DateTime.Now, deliveries)

            ' Only the oldest timestamp is dropped, one per new reading, to hold the history at
            ' about 10000 entries.
            If flowHistory.Count > 10000 Then
                Dim minTime As DateTime = flowHistory.Keys.Min
                flowHistory.Remove(minTime)
            End If
            Thread.Sleep(60000)
        Loop
    End Sub

    Function GeneratePassengerCount() As Integer
        Dim deliveries As Integer = Math.Floor(Rnd() * maxDailyDeliveries * numLanes)
        ' Rnd is in [0, 1), so the count is 0 to maxDailyDeliveries * numLanes - 1.
        Return Math.Max(0, Math.Min(deliveries, maxDailyDeliveries * numLanes))
    End Function
#End Region

End Class
