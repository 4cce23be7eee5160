' Manages a fleet of cars held in elevatorStates (car number to a state string such as IDLE,
' MAINTENANCE, EMERGENCY or VIP_SERVICE) and in elevatorFloors (current floors), and reports
' metrics on it. Idle cars are sent toward floors that PredictFlow marks busy, and cars due for
' service go to floor 1 in MAINTENANCE until a background task returns them to IDLE an hour later
' and logs it. Wait estimates use the nearest idle car's distance to floor 1 times
' modelParameters.SecondsPerFloor. AdjustSpeedForLoad and RecordFeedback rewrite that value, so
' calling them first changes every later estimate and the metrics report. AnalyzeFeedback counts
' lines from the log that RecordFeedback appends.
Partial Friend NotInheritable Class ElevatorTrafficSystem
    Public Sub RepositionIdleElevators()
        For Each elevator As Integer In elevatorStates.Keys
            If elevatorStates(elevator) = "IDLE" Then
                Dim targetFloor As Integer = FindBusyFloor(elevator)

                ' elevatorFloors is indexed from zero while car numbers start at 1, hence elevator - 1.
                If Math.Abs(elevatorFloors(elevator - 1) - targetFloor) > 5 Then
                    MoveElevator(elevator, targetFloor)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Scans floors 1 to numFloors and picks the floor closest to the car whose load, read that many
    ''' minutes ahead, is above the prediction tolerance. On ties the lower floor wins. If no floor qualifies, the car's
    ''' current floor is returned.
    ''' </summary>
    Public Function FindBusyFloor(elevatorId As Integer) As Integer
        Dim result As Integer
        Dim currentFloor As Integer = elevatorFloors(elevatorId - 1)
        Dim smallestDistance As Integer = numFloors
        Dim bestFloor As Integer = currentFloor
        Dim topFloor As Integer = numFloors
        Dim floorNumber As Integer = 1

        While floorNumber <= topFloor
            ' Each floor is checked against a different future moment, so floor 3 is tested with
            ' the flow forecast three minutes from now.
            Dim checkTime As DateTime = DateTime.Now.AddMinutes(floorNumber)
            If PredictFlow(checkTime) > modelParameters.PredictionTolerance Then
                Dim distance As Integer = Math.Abs(floorNumber - currentFloor)
                ' The strict comparison keeps the earlier, lower floor when two qualifying floors
                ' are equally close.
                If distance < smallestDistance Then
                    smallestDistance = distance
                    bestFloor = floorNumber
                End If
            End If
            floorNumber = floorNumber + 1
        End While

        result = bestFloor
        Return result
    End Function
    Public Sub PerformDueMaintenance()
        For Each elevator As Integer In elevatorStates.Keys
            If IsMaintenanceDue(elevator) Then
                ' The state changes before the move, so the car is no longer IDLE and
                ' RepositionIdleElevators and FindNearestIdleElevator skip it while it is
                ' serviced.
                elevatorStates(elevator) = "MAINTENANCE"
                MoveElevator(elevator, 1)
                CompleteMaintenanceAsync(elevator)
            End If
        Next
    End Sub
    Public Function IsMaintenanceDue(elevatorId As Integer) As Boolean
        Dim lastMaintenance As DateTime = GetLastMaintenanceDate(elevatorId)
        Dim elapsed As TimeSpan = DateTime.Now.Subtract(lastMaintenance)
        ' Maintenance counts as due only past 30 whole days; exactly 30 days elapsed is not due.
        Return elapsed.TotalDays > 30
    End Function
    Public Function GetLastMaintenanceDate(elevatorId As Integer) As DateTime
        Dim result As DateTime
        Dim now As DateTime

        now = DateTime.Now
        ' Rnd() returns a value in [0, 1), so the date falls 0 to 59 days back, and about half of
        ' the calls yield a due car.
        result = now.AddDays(-CInt(Math.Floor(Rnd() * 60)))
        Return result
    End Function
    Private Async Function CompleteMaintenanceAsync(elevatorId As Integer) As System.Threading.Tasks.Task
        While True
            ' Waits one hour (3,600,000 ms) before the car is set back to IDLE, without blocking
            ' the caller, so PerformDueMaintenance and RunNightMaintenance return at once and due cars are serviced together.
            Await System.Threading.Tasks.Task.Delay(3600000)
            elevatorStates(elevatorId) = "IDLE"
            Exit While
        End While
        ' Logging happens only after the car is back in IDLE, so the logged time is when the hour
        ' ended.
        LogMaintenance(elevatorId)
    End Function
    Private Sub LogMaintenance(elevatorId As Integer)
        Dim message = String.Format("Maintenance performed on Elevator {0} at {1}", elevatorId, DateTime.Now)
        ' Cars whose hours end together log one at a time, so no line is lost to a sharing violation.
        SyncLock g
            g.AppendAllText("Maintenance_Log.txt", message & vbCrLf)
        End SyncLock
    End Sub
    Public Function CalculateAverageWaitTime() As Double
        Dim weightedSum As Double = 0
        Dim totalCount As Integer = 0
        For Each entry In flowHistory
            Dim waitTime = EstimateWaitTime(entry.Key)
            ' Each history entry is weighted by its count: waits of 20 s with count 3 and 10 s
            ' with count 1 average (60 + 10) / 4 = 17.5. An empty history returns 0.
            weightedSum += waitTime * entry.Value
            totalCount += entry.Value
        Next
        Dim average As Double = If(totalCount > 0, weightedSum / totalCount, 0)
        Return average
    End Function
    Public Function EstimateWaitTime(requestTime As DateTime) As Double
        Dim elevator As Integer = FindNearestIdleElevator(requestTime)
        Dim distance As Integer = Math.Abs(elevatorFloors(elevator - 1) - 1)
        ' Example: a car at floor 7 with SecondsPerFloor = 2.5 gives 6 * 2.5 + 5 = 20.
        Dim waitTime As Double = distance * modelParameters.SecondsPerFloor + 5
        Return waitTime
    End Function
    Public Function FindNearestIdleElevator(requestTime As DateTime) As Integer
        Dim smallestDistance As Integer = numFloors
        ' Car 1 is returned when no car is IDLE, so callers still receive a valid car number.
        Dim bestElevator As Integer = 1

        For Each elevator As Integer In elevatorStates.Keys
            If elevatorStates(elevator) = "IDLE" Then
                Dim distance As Integer = Math.Abs(elevatorFloors(elevator - 1) - 1)
                ' Distance is measured to floor 1. On ties the car met first in key order is kept.
                If distance < smallestDistance Then
                    smallestDistance = distance
                    bestElevator = elevator
                End If
            End If
        Next
        Dim result As Integer = bestElevator

        Return result
    End Function
    Public Function GetThreeQuarterFloor() As Integer
        ' Example: numFloors = 10 gives 7.
        Dim result As Integer = CInt(Math.Floor(numFloors * 0.75))
        Return result
    End Function
    Public Sub GenerateMetricsReport()
        Dim report As System.Text.StringBuilder

        report = New System.Text.StringBuilder
        report.AppendLine("Performance Metrics")
        report.AppendLine(String.Format("Average Wait Time: {0:F2} seconds", CalculateAverageWaitTime()))
        ' P2 multiplies the ratio by 100 and prints it as a percentage with two decimals.
        report.AppendLine(String.Format("Prediction Accuracy: {0:P2}", CalculatePredictionAccuracy()))
        report.AppendLine(String.Format("Energy Consumption: {0:F2} kWh", EstimateEnergyUsage()))
        report.AppendLine(String.Format("Efficiency: {0:F2} passengers/second", CalculateEfficiency()))
        g.WriteAllText(String.Format("Metrics_{0:yyyyMMdd}.txt", DateTime.Now), report.ToString())
    End Sub
    Public Sub AdjustSpeedForLoad()
        Dim load As Double = PredictFlow(DateTime.Now)

        ' A heavier load sets fewer seconds per floor. Loads of exactly 75 or 25 fall to the
        ' middle value of 2.5.
        If load > 75.0 Then
            modelParameters.SecondsPerFloor = 2.0
        ElseIf load < 25.0 Then
            modelParameters.SecondsPerFloor = 3.0
        Else
            modelParameters.SecondsPerFloor = 2.5
        End If
    End Sub
    Public Function CalculateReliability() As Double
        Dim unavailable As Double = 0
        Dim total As Double = 0

        For Each elevator As Integer In elevatorStates.Keys
            ' VIP_SERVICE and IDLE cars count as available. With 4 cars and 1 in MAINTENANCE, the
            ' result is 1 - 1/4 = 0.75, and with no cars it is 1.
            If elevatorStates(elevator) = "MAINTENANCE" OrElse elevatorStates(elevator) = "EMERGENCY" Then
                unavailable += 1
            End If
            total += 1
        Next
        Dim availability As Double = If(total > 0, 1 - (unavailable / total), 1)
        Return availability
    End Function
    Public Sub RecordFeedback(ByVal feedback As String)
        g.AppendAllText("Feedback_Log.txt", String.Format("{0}: {1}", DateTime.Now, feedback) & vbCrLf)
        ' Lowercasing first makes the match case-insensitive, so "SLOW" also triggers the speed
        ' adjustment. The entry is logged before any adjustment.
        Dim isSlow = feedback.ToLower().Contains("slow")
        If isSlow Then
            AdjustSpeedForLoad()
        End If
    End Sub
    Public Function AnalyzeFeedback() As String
        Dim complaints = 0
        Dim lines = CType(g.ReadAllLines("Feedback_Log.txt"), String())

        For Each line In lines
            ' A line that mentions both words still counts as one complaint.
            If line.ToLower().Contains("slow") OrElse line.ToLower().Contains("wait") Then
                complaints += 1
            End If
        Next

        Return $"Feedback Analysis: {complaints} complaints about wait times"
    End Function
    Public Sub StartVipService()
        Dim targetFloor As Integer = GetVipFloor()
        Dim elevator As Integer = FindNearestIdleElevator(DateTime.Now)

        MoveElevator(elevator, targetFloor)
        ' The car leaves the IDLE set once this state is set, so later idle searches and
        ' repositioning pass over it.
        elevatorStates(elevator) = "VIP_SERVICE"
    End Sub
    Public Function GetVipFloor() As Integer
        Dim result As Integer = numFloors
        Return result
    End Function

End Class
