' Watches a shared elevator model and turns it into console alerts, dated text reports and moves
' of idle cars. Every method walks the keys of the late-bound state dictionary as car ids and
' reads each car's floor at index id minus 1, so a key whose id minus 1 falls outside the floor
' collection fails that lookup. Each report writer first calls its matching metric function for
' the header line, then walks the cars again for per-car lines. It then hands the text to the file
' object's WriteAllText under a name carrying today's date. The two idle-car methods move cars
' only by calling the traffic system's MoveElevator.
Partial Friend NotInheritable Class ElevatorMonitor
    Private elevators, elevatorFloors, elevatorStates As Object
    Private totalElevators As Integer
    Private fileSystem As Object
    Private timing As Simulation.Timing.ElevatorTiming
    Private elevatorSystem As ElevatorTrafficSystem

    ''' <summary>
    ''' The monitor of an ElevatorTrafficSystem: the cars (their floors, index car - 1), their statuses, the file
    ''' object and the timing are ElevatorTrafficSystem's own objects, shared, not copied; cars move through its MoveElevator.
    ''' </summary>
    Public Sub New(elevatorSystem As ElevatorTrafficSystem, elevatorFloors As Object, elevatorStates As Object, totalElevators As Integer, fileSystem As Object, timing As Simulation.Timing.ElevatorTiming)
        Me.elevatorSystem = elevatorSystem
        ' elevators holds the same floor collection as elevatorFloors, so its Count in
        ' GetAlertFrequency is the number of floor entries.
        elevators = elevatorFloors
        Me.elevatorFloors = elevatorFloors
        Me.elevatorStates = elevatorStates
        Me.totalElevators = totalElevators
        Me.fileSystem = fileSystem
        Me.timing = timing
    End Sub

    Public Sub CheckForAlerts()
        ' An alert depends on an exact string match, so any other state value, including
        ' differently cased text, raises nothing.
        For Each elevatorId As Integer In elevatorStates.Keys
            If elevatorStates(elevatorId) = "EMERGENCY" OrElse elevatorStates(elevatorId) = "OVERLOADED" Then RaiseAlert(elevatorId)
        Next
    End Sub

    Private Sub RaiseAlert(ByVal elevatorId As Integer)
        ' The time stamp is the local clock at the moment of checking.
        Dim message As String = String.Format("Alert: Elevator {0} in critical state at {1}", elevatorId, DateTime.Now)
        Console.WriteLine(message)
    End Sub

    Public Function GetAlertFrequency() As Double
        Dim alertCount As Integer = 0
        ' The result is alerting cars divided by the number of floor entries, so 2 of 8 cars in
        ' EMERGENCY or OVERLOADED gives 0.25. An empty collection returns 0 instead of dividing.
        Dim count As Double = elevators.Count

        For Each elevatorId As Integer In elevatorStates.Keys
            If elevatorStates(elevatorId) = "EMERGENCY" OrElse elevatorStates(elevatorId) = "OVERLOADED" Then alertCount += 1
        Next

        Return If(count > 0, alertCount / count, 0)
    End Function

    Public Sub GenerateAlertReport()
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("Alert Report")
        sb.AppendLine(String.Format("Alert Frequency: {0:F4} alerts/minute", GetAlertFrequency()))

        For Each elevatorId As Integer In elevatorStates.Keys
            If elevatorStates(elevatorId) = "EMERGENCY" OrElse elevatorStates(elevatorId) = "OVERLOADED" Then
                ' Each line carries the time the report is built, not when the car entered its
                ' state.
                sb.AppendLine(String.Format("Elevator {0}: Alert at {1}", elevatorId, DateTime.Now))
            End If
        Next

        fileSystem.WriteAllText(String.Format("Alert_Report_{0:yyyyMMdd}.txt", DateTime.Now), sb.ToString())
    End Sub

    Public Sub DispatchIdleElevators()
        Dim floors As New List(Of Integer) From {1, 10, 20}

        For Each elevatorId As Integer In elevatorStates.Keys
            Dim isIdle As Boolean = (elevatorStates(elevatorId) = "IDLE")
            If isIdle Then
                ' Rnd returns a value in [0, 1), so Floor of it times 3 is 0, 1 or 2. For example,
                ' 0.7 gives 2.1, index 2, floor 20.
                elevatorSystem.MoveElevator(elevatorId, floors(CInt(Math.Floor(Rnd() * floors.Count))))
            End If
        Next
    End Sub

    Public Function GetAverageResponseTime() As Double
        Dim responseTimes As New List(Of Double)

        For Each elevatorId As Integer In elevatorStates.Keys
            ' Response time assumes travel from floor 1 to the car, so a car on floor 7 with 2
            ' seconds per floor scores 6 × 2 = 12 seconds.
            Dim distance As Integer = Math.Abs(elevatorFloors(elevatorId - 1) - 1)
            responseTimes.Add(distance * timing.SecondsPerFloor)
        Next

        ' Average throws InvalidOperationException when the state dictionary has no keys.
        Return responseTimes.Average()
    End Function

    Public Sub GenerateEmergencyResponseReport()
        Dim report As New System.Text.StringBuilder
        report.AppendLine("Emergency Response Report")
        report.AppendLine(String.Format("Average Response Time: {0:F2} seconds", GetAverageResponseTime()))

        For Each elevatorId As Integer In elevatorStates.Keys
            Dim distance As Integer = Math.Abs(elevatorFloors(elevatorId - 1) - 1)
            report.AppendLine(String.Format("Elevator {0}: Response Time {1:F2} seconds", elevatorId, distance * timing.SecondsPerFloor))
        Next

        fileSystem.WriteAllText(String.Format("Emergency_Response_Report_{0:yyyyMMdd}.txt", DateTime.Now), report.ToString())
    End Sub

    Public Sub DistributeIdleElevators()
        ' This uses the same random pick as DispatchIdleElevators, spread over five floors, so the
        ' index runs from 0 to 4.
        Dim floors As New List(Of Integer) From {1, 10, 20, 30, 40}

        For Each elevatorId As Integer In elevatorStates.Keys
            Dim isIdle As Boolean = elevatorStates(elevatorId) = "IDLE"
            If isIdle Then
                elevatorSystem.MoveElevator(elevatorId, floors(CInt(Math.Floor(Rnd() * floors.Count))))
            End If
        Next
    End Sub

    Public Function GetPrioritizationEfficiency() As Double
        Dim priorityFloors As New List(Of Integer) From {1, 10, 20, 30, 40}
        Dim priorityCount As Integer = 0

        For Each elevatorId As Integer In elevatorStates.Keys
            ' CInt converts the late-bound floor value before the membership test against the
            ' fixed floor list.
            Dim atPriorityFloor As Boolean = priorityFloors.Contains(CInt(elevatorFloors(elevatorId - 1)))
            If atPriorityFloor Then priorityCount += 1
        Next

        ' This divides by the constructor's count, not the dictionary size, so 3 of 10 cars gives
        ' 0.3, printed by P2 as 30.00 %. A zero count gives NaN or Infinity from Double division.
        Return priorityCount / totalElevators
    End Function

    Public Sub GeneratePrioritizationReport()
        Dim report As New System.Text.StringBuilder
        report.AppendLine("Prioritization Report")
        report.AppendLine(String.Format("Efficiency: {0:P2}", GetPrioritizationEfficiency()))

        For Each elevatorId As Integer In elevatorStates.Keys
            report.AppendLine(String.Format("Elevator {0}: Position {1}", elevatorId, elevatorFloors(elevatorId - 1)))
        Next

        fileSystem.WriteAllText(String.Format("Prioritization_Report_{0:yyyyMMdd}.txt", DateTime.Now), report.ToString())
    End Sub
End Class
