' Builds text reports and runs maintenance moves over every elevator keyed in elevatorStates. Each
' report is assembled in a StringBuilder and handed to reportWriter under a name stamped with
' today's date, so two runs on one day produce the same file name. Calibration, overload and
' low-traffic routines change elevatorStates or call MoveElevator. The accuracy and overload
' reports read back the floors and states those routines leave behind, so they reflect whichever
' ran last.
Imports System.Text

Partial Friend NotInheritable Class ElevatorTrafficSystem

    ''' <summary>
    ''' Declared as Object, so each WriteAllText call is bound at run time and a missing member
    ''' shows up only when a report is written.
    ''' </summary>
    Private reportWriter As Object

    Public Sub GenerateUpgradeSchedule()
        Dim schedule As New System.Text.StringBuilder()
        For Each elevatorId As Integer In elevatorStates.Keys
            ' Every elevator gets the same date, 90 days after the call, since nothing per
            ' elevator goes into it.
            Dim nextUpgradeDate As DateTime = DateTime.Now.AddDays(90)
            schedule.AppendLine($"Elevator {elevatorId}: Next upgrade on {nextUpgradeDate:yyyy-MM-dd}")
        Next
        reportWriter.WriteAllText($"Upgrade_Schedule_{DateTime.Now:yyyyMMdd}.txt", schedule.ToString())
    End Sub

    Public Function GetHourlyPassengerReport() As String
        Dim report As New System.Text.StringBuilder()

        Dim hourlyPassengers As New Dictionary(Of Integer, Integer)()

        ' Only the hour of each timestamp key is kept, so different days fold together: 08:15 with
        ' 4 and the next day's 08:40 with 6 give "Hour 8: 10".
        For Each item In flowHistory
            Dim hour As Integer = item.Key.Hour

            If Not hourlyPassengers.ContainsKey(hour) Then
                hourlyPassengers.Add(hour, 0)
            End If
            hourlyPassengers(hour) += item.Value
        Next

        ' Lines follow the dictionary's enumeration rather than a sort by hour, and hours absent
        ' from flowHistory get no line.
        For Each kvp In hourlyPassengers
            report.AppendLine($"Hour {kvp.Key}: {kvp.Value} passengers")
        Next
        Return report.ToString()
    End Function

    Public Sub MoveRandomlyInLowTraffic()
        Dim directions As New List(Of Integer) From {1, 2, 3}

        ' Pseudo-random elevator behavior
        For Each elevatorId As Integer In elevatorStates.Keys
            If PredictFlow(DateTime.Now) < 25 Then
                ' Rnd() lies in [0, 1), so the floored product is 0 to 2. For example, 0.7 gives
                ' 2.1, floored to 2, which passes 3 to MoveElevator.
                Dim randomDirection As Integer = CInt(Math.Floor(Rnd() * directions.Count))
                MoveElevator(elevatorId, directions(randomDirection))
            End If
        Next
    End Sub

    Public Function CalculateEnergySavings() As Double
        ' For example, numFloors = 20 and numLanes = 5 give 10.0. If actual use is above that, savings are
        ' negative.
        Dim normalUsage As Double = (numFloors * numLanes) * 0.1
        Dim actualUsage As Double = EstimateEnergyUsage()
        Return normalUsage - actualUsage
    End Function

    Public Sub GenerateEnergyReport()
        Dim report As New System.Text.StringBuilder()
        report.AppendLine("Energy Report")
        ' EstimateEnergyUsage runs here and again inside CalculateEnergySavings, so both lines
        ' agree only if its result does not change between the calls.
        report.AppendLine($"Total Consumption: {EstimateEnergyUsage():F2} kWh")
        report.AppendLine($"Savings: {CalculateEnergySavings():F2} kWh")

        reportWriter.WriteAllText($"Energy_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub


    Public Sub CalibrateElevators()
        For Each elevatorId As Integer In elevatorStates.Keys
            ' Any earlier state, such as OVERLOADED, is overwritten and ends as IDLE, so
            ' CountOverloads stops counting it.
            elevatorStates(elevatorId) = "CALIBRATING"
            ' The moves go bottom, top and bottom again, leaving the elevator at 1, which
            ' CalculateCalibrationAccuracy counts as accurate.
            MoveElevator(elevatorId, 1)
            MoveElevator(elevatorId, numFloors)
            MoveElevator(elevatorId, 1)
            elevatorStates(elevatorId) = "IDLE"
        Next
    End Sub

    Public Function CalculateCalibrationAccuracy() As Double
        Dim accurateCount As Integer = 0
        For Each elevatorId As Integer In elevatorStates.Keys
            ' An elevator counts as accurate only when its position is exactly 1 or numFloors. elevatorFloors is
            ' indexed from zero, so elevator ids are taken to start at 1.
            If elevatorFloors(elevatorId - 1) = 1 OrElse elevatorFloors(elevatorId - 1) = numFloors Then
                accurateCount += 1
            End If
        Next
        ' 3 of numLanes = 4 gives 0.75, shown as 75.00 %. If numLanes is 0, the result is NaN or
        ' Infinity.
        Return accurateCount / numLanes
    End Function

    Public Sub GenerateCalibrationReport()
        Dim report As New System.Text.StringBuilder()
        report.AppendLine("Calibration Report")
        ' P2 multiplies by 100 and appends a percent sign.
        report.AppendLine($"Accuracy: {CalculateCalibrationAccuracy():P2}")
        For Each elevatorId As Integer In elevatorStates.Keys
            report.AppendLine($"Elevator {elevatorId}: Position {elevatorFloors(elevatorId - 1)}")
        Next
        reportWriter.WriteAllText($"Calibration_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub

    Public Sub CheckOverload(ByVal elevatorId As Integer)
        ' This is strictly greater, so a load equal to elevatorCapacity is not an overload.
        If GeneratePassengerCount() > elevatorCapacity Then
            elevatorStates(elevatorId) = "OVERLOADED"
            ' The state stays OVERLOADED after this move, and nothing here clears it.
            MoveElevator(elevatorId, 1)
            ReportOverload(elevatorId)
        End If
    End Sub

    Private Sub ReportOverload(ByVal elevatorId As Integer)
        System.Console.WriteLine($"Overload in Elevator {elevatorId} at {DateTime.Now}")
    End Sub

    Public Function CountOverloads() As Integer
        Dim overloadCount As Integer = 0
        For Each elevatorId As Integer In elevatorStates.Keys
            If elevatorStates(elevatorId) = "OVERLOADED" Then
                overloadCount += 1
            End If
        Next
        Return overloadCount
    End Function

    Public Sub GenerateOverloadReport()
        Dim report As New System.Text.StringBuilder()
        report.AppendLine("Overload Report")
        report.AppendLine($"Total Incidents: {CountOverloads()}")
        For Each elevatorId As Integer In elevatorStates.Keys
            If elevatorStates(elevatorId) = "OVERLOADED" Then
                ' The time printed is when the report runs, not when the overload was detected.
                report.AppendLine($"Elevator {elevatorId}: Overloaded at {DateTime.Now}")
            End If
        Next
        reportWriter.WriteAllText($"Overload_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub

End Class
