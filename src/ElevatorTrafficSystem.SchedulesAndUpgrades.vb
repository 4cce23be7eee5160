' Adds fleet-wide operations over the elevatorStates map: resetting, shutting down, upgrading and
' placing cars, plus cost, uptime and satisfaction figures. Most methods loop over the keys of
' elevatorStates, and several set a status string such as IDLE, OFFLINE or UPGRADING and call
' MoveElevator. The maintenance schedule and diagnostics go through the late-bound fileStore under
' day-stamped file names, and the upgrade log goes through it under a fixed name. RestartSystem
' chains reset, flow history, training and placement in that order.
Partial Friend NotInheritable Class ElevatorTrafficSystem
    Private fileStore As Object

    Public Sub ResetElevators()
        ' Each car is marked IDLE and then sent to floor 1.
        For Each elevatorId As Integer In elevatorStates.Keys
            elevatorStates(elevatorId) = "IDLE"
            MoveElevator(elevatorId, 1)
        Next
    End Sub

    Public Function GetPeakTimes() As List(Of TimeSpan)
        Dim peakTimes As New List(Of TimeSpan)
        ' Only entries whose value is above 75 count, and only their time of day is kept, so an
        ' entry at 08:30 with value 80 adds 08:30:00.
        For Each entry As Object In flowHistory
            If entry.Value > 75 Then peakTimes.Add(entry.Key.TimeOfDay)
        Next
        Return peakTimes
    End Function

    Public Function GetGroundFloor() As Integer
        Return 1
    End Function

    Public Sub GenerateMaintenanceSchedule()
        Dim schedule As New System.Text.StringBuilder
        For Each elevatorId As Integer In elevatorStates.Keys
            Dim lastMaintenance As DateTime = GetLastMaintenanceDate(elevatorId)
            ' The next date is always 30 days after the last one, so a car serviced 5 days ago is
            ' due in 25 days.
            Dim nextMaintenance = lastMaintenance.AddDays(30)
            schedule.AppendLine($"Elevator {elevatorId}: Next maintenance on {nextMaintenance:yyyy-MM-dd}")
        Next
        fileStore.WriteAllText($"Maintenance_Schedule_{DateTime.Now:yyyyMMdd}.txt", schedule.ToString())
    End Sub

    Public Sub PlaceElevatorsAtBusiestFloors()
        Dim forecast As New Dictionary(Of Integer, Double)
        Dim floorCount As Integer = numFloors
        ' Floor f is scored with PredictFlow for f minutes from now, so floor 3 uses the time
        ' three minutes ahead.
        For floor As Integer = 1 To floorCount
            forecast.Add(floor, PredictFlow(DateTime.Now.AddMinutes(floor)))
        Next
        Dim ordered = forecast.OrderByDescending(Function(item) item.Value)
        Dim lastIndex As Integer = numLanes - 1
        ' Car k goes to the k-th highest-demand floor. numLanes must not exceed numFloors, or ElementAt throws.
        ' The sort is stable, so on equal demand the lower floor ranks first.
        For index As Integer = 0 To lastIndex
            MoveElevator(index + 1, ordered.ElementAt(index).Key)
        Next
    End Sub

    Public Sub ShutDownElevators()
        ' Each car is moved to floor 1 before it is marked OFFLINE, and SaveState runs once, after
        ' every car has been marked.
        For Each elevatorId As Integer In elevatorStates.Keys
            MoveElevator(elevatorId, 1)
            elevatorStates(elevatorId) = "OFFLINE"
        Next
        SaveState()
    End Sub

    Public Function CalculateSatisfaction() As Double
        ' CalculateAverageWaitTime is inverted before averaging, e.g. 2, 0.8 and 0.9 give (0.5 + 0.8 + 0.9) / 3 ≈
        ' 0.73.
        Return (1 / CalculateAverageWaitTime() + CalculateEfficiency() + CalculateReliability()) / 3
    End Function

    Public Sub GenerateDiagnosticsReport()
        Dim report As New System.Text.StringBuilder
        report.AppendLine("System Diagnostics")
        report.AppendLine($"Reliability: {CalculateReliability():P2}")
        report.AppendLine($"Satisfaction: {CalculateSatisfaction():F2}")
        report.AppendLine($"Energy Usage: {EstimateEnergyUsage():F2} kWh")
        fileStore.WriteAllText($"Diagnostics_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub

    Public Sub RestartSystem()
        ResetElevators()
        GenerateFlowHistory()
        RunTrainingRounds()
        MoveToPredictedFloors()
    End Sub

    Public Function CalculateMaintenanceCost() As Double
        Dim total As Double = 0
        For Each elevatorId As Integer In elevatorStates.Keys
            If IsMaintenanceDue(elevatorId) Then
                total += 1000
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' The current hour is read again for each car, and maintenance is started only between hour 0
    ''' and hour 5.
    ''' </summary>
    Public Sub RunNightMaintenance()
        Dim nightHours As New List(Of Integer) From {0, 1, 2, 3, 4, 5}
        For Each elevatorId As Integer In elevatorStates.Keys
            If nightHours.Contains(DateTime.Now.Hour) Then
                CompleteMaintenanceAsync(elevatorId)
            End If
        Next
    End Sub

    Public Function CalculateUptime() As Double
        Dim available As Double = 0
        Dim total As Double = 0

        For Each elevatorId As Integer In elevatorStates.Keys
            ' Only IDLE and MOVING count as available, so 3 such cars out of 4 give 0.75, and an
            ' empty map gives 0 instead of dividing by zero.
            If elevatorStates(elevatorId) = "IDLE" OrElse elevatorStates(elevatorId) = "MOVING" Then
                available += 1
            End If
            total += 1
        Next
        Return If(total > 0, available / total, 0)
    End Function

    ''' <summary>
    ''' Cars are upgraded one after another, and each stays UPGRADING while the calling thread
    ''' sleeps 7,200,000 ms (two hours).
    ''' </summary>
    Public Sub UpgradeElevators()
        For Each elevatorId As Integer In elevatorStates.Keys
            elevatorStates(elevatorId) = "UPGRADING"
            Threading.Thread.Sleep(7200000)
            elevatorStates(elevatorId) = "IDLE"
            LogUpgrade(elevatorId)
        Next
    End Sub

    Private Sub LogUpgrade(elevatorId As Integer)
        Dim message As String = $"Upgrade performed on Elevator {elevatorId} at {DateTime.Now}"
        fileStore.AppendAllText("Upgrade_Log.txt", message + vbNewLine)
    End Sub

    ''' <summary>
    ''' Every car costs a flat 5000 whether or not it needs an upgrade, so 4 cars give 20000.
    ''' </summary>
    Public Function CalculateUpgradeCost() As Double
        Dim total As Double = 0
        For Each elevatorId As Integer In elevatorStates.Keys
            total += 5000
        Next
        Return total
    End Function
End Class
