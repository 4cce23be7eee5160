Imports System.Threading

Partial Friend NotInheritable Class ElevatorTrafficSystem

#Region "Global Variables"
    Private flowHistory As IDictionary(Of Date, Integer)
    Private elevatorFloors As List(Of Integer)
    Private extraState As Object
    Private elevatorStates As IDictionary(Of Integer, String)
    Private s As Double
    Private numFloors As Integer
    Private numLanes As Integer
    Private maxDailyDeliveries As Integer
    Private traffic As Object
    Private U As Lk63.f7BSd9m.ModelParameters = New Lk63.f7BSd9m.ModelParameters
    Private monitor As ElevatorMonitor

    Public Sub New()
        ' Kept newest first, whatever order the readings come in, so Take gives the latest.
        flowHistory = New SortedDictionary(Of Date, Integer)(Comparer(Of Date).Create(Function(x, y) y.CompareTo(x)))
        elevatorFloors = New List(Of Integer)
        extraState = New Object()
        U.v = New Dictionary(Of TimeSpan, Double)
        ' Its Keys is a copy, so the loops over I.Keys may set a car's status while they walk them.
        elevatorStates = New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, String)
        U.a = New Dictionary(Of String, Double)

        ' A building of 40 floors (GetRandomFloor and DistributeIdleElevators send cars up to 40)
        ' with 4 cars of 20 passengers. GeneratePassengerCount gives 0 to 25 * 4 - 1 passengers, the range GenerateFlowHistory gives.
        numFloors = 40
        numLanes = 4
        maxDailyDeliveries = 25
        h = 20
        ' The weighted sum PredictFlow takes reaches about 58 (Saturday, 24 h, flows of 99), so s = 1.7
        ' makes it read as a load in percent.
        s = 1.7
        F = 0.1
        U.i = 2.5
        U.U = 0.1
        U.q = 5
        g = New System.IO.Abstractions.FileSystem().File
        fileSystem = g
        fileStore = g
        reportWriter = g
        InitializeElevatorsAndModel()
        monitor = New ElevatorMonitor(Me, elevatorFloors, elevatorStates, numLanes, g, U)
    End Sub
#End Region

#Region "Timer Methods"
    Sub InitializeElevatorsAndModel()
        For i As Integer = 1 To numLanes
            elevatorFloors.Add(1)
            elevatorStates.Add(i, "IDLE")
        Next

        For j As Integer = 0 To 23
            U.v.Add(New TimeSpan(j, 0, 0), 0.0)
        Next

        U.a.Add("time_of_day", 0.3)
        U.a.Add("day_of_week", 0.2)
        U.a.Add("historical_flow", 0.4)
        U.a.Add("recent_trends", 0.1)
    End Sub

    Sub GenerateFlowHistory()
        Dim startTime As DateTime = DateTime.Now
        For i As Integer = 1 To 1000 Step 1
            'Shift back by 15 minutes on each iteration
            Dim X As DateTime = startTime.AddMinutes(-i * 15)
            Dim value As Integer = Math.Floor(Rnd() * 100)

            flowHistory.Add(X, value)
        Next
    End Sub
#End Region

#Region "Get Delivery Rates"
    Function GetMeanRecentFlow(ByVal last_n As Integer) As Double
        'Get N number of flow rates from current database (traffic) and find average
        Dim flows = flowHistory.Take(last_n)
        Dim flowSum As Integer = 0
        Dim i As Integer = 0

        For Each flow In flows
            flowSum += flow.Value
            i += 1
        Next

        Dim mean As Double
        ' An empty history gives a mean of 0, not a division by zero.
        If i > 0 Then
            mean = flowSum / i
        Else
            mean = 0
        End If

        Return mean
    End Function


    Sub RunTrainingRounds()
        Dim i = U.q

        For k = 1 To i
            For Each P In flowHistory
                'apply time factor to find adjusted weight
                Dim adjustedWeight As Double = PredictFlow(P.Key)
                Dim a As Double = P.Value
            Next
        Next

    End Sub

#End Region

#Region "Find Mean Flow"
    Function PredictFlow(ByVal transaction_start_time As DateTime) As Double
        Dim TransactionTimeOfDay = transaction_start_time.TimeOfDay

        ' DayOfWeek runs from Sunday = 0 to Saturday = 6.
        Dim dayWeight As Double = U.a("day_of_week") * transaction_start_time.DayOfWeek
        Dim timeWeight As Double = U.a("time_of_day") * (TransactionTimeOfDay.TotalHours)
        Dim historicTrafficWeight As Double = U.a("historical_flow") * GetMeanRecentFlow(10)
        Dim recentTrafficWeight As Double = U.a("recent_trends") * GetMeanRecentFlow(5)

        Return ((dayWeight + timeWeight + historicTrafficWeight + recentTrafficWeight) * s)
    End Function
#End Region

#Region "Calculation Methods"
    Private Sub UpdateWeights(ByVal flow_rate As Double, ByVal start_time As Date)
        U.a("day_of_week") += s * flow_rate * start_time.DayOfWeek
        U.a("time_of_day") += s * flow_rate * start_time.TimeOfDay.TotalHours
        U.a("historical_flow") += s * flow_rate * GetMeanRecentFlow(10)
        U.a("recent_trends") += s * flow_rate * GetMeanRecentFlow(5)
    End Sub
#End Region

#Region "Position Functions"

    Sub MoveToPredictedFloors()
        ' Each move sleeps before returning, so elevators move one after another, not together.
        For Each i As Integer In elevatorStates.Keys
            Dim v = PredictNextFloor(i)
            MoveElevator(i, v)
        Next

    End Sub

    Function PredictNextFloor(ByVal elevator_n As Integer) As Integer
        ' Elevator numbers start at 1 but the floor list is zero-based, so subtract 1.
        Dim floorStop As Integer = elevatorFloors(elevator_n - 1)

        Dim fstop As Double = PredictFlow(DateTime.Now)
        ' The factor is read as a percentage of the building height, then clamped to 1..numFloors.
        ' With a factor of 45 and 20 floors, Floor(45 * 20 / 100) gives floor 9. A factor below 5
        ' gives floor 0, which is raised to 1.
        Dim floor As Integer = Math.Floor(fstop * numFloors / 100)
        Dim nextFloor = Math.Max(1, Math.Min(numFloors, floor))

        Return nextFloor
    End Function

    Sub MoveElevator(ByVal elevator_n As Integer, ByVal floor As Integer)
        Dim floorStop As Integer = elevatorFloors(elevator_n - 1)
        ' The car shows MOVING while it travels and then its status from before (EMERGENCY,
        ' MAINTENANCE, OVERLOADED... stay until their job sets them back).
        Dim status As String = elevatorStates(elevator_n)
        elevatorStates(elevator_n) = "MOVING"

        Dim mph As Double = Math.Abs(floor - floorStop) * U.i
        ' Travel time is the floors crossed times U.i, in seconds. For example, 3 floors at 2
        ' gives a 6000 ms sleep, which blocks the calling thread.
        Thread.Sleep(mph * 1000)

        elevatorFloors(elevator_n - 1) = floor
        elevatorStates(elevator_n) = status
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
