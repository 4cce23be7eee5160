Imports System.Text

Partial Friend NotInheritable Class ElevatorTrafficSystem

    Public Function CalculateReportingCoverage() As Double
        Dim covered As Integer = 0
        Dim total As Integer = 4
        ' The date is read again in each check, so a run across midnight can mix two days.
        If g.Exists($"Report_{DateTime.Now:yyyyMMdd}.txt") Then
            covered += 1
        End If
        If g.Exists($"Performance_Report_{DateTime.Now:yyyyMMdd}.txt") Then
            covered += 1
        End If
        If g.Exists($"Optimization_Report_{DateTime.Now:yyyyMMdd}.txt") Then
            covered += 1
        End If
        If g.Exists($"Energy_Report_{DateTime.Now:yyyyMMdd}.txt") Then
            covered += 1
        End If
        ' The result runs from 0 to 1. For example, 3 of the 4 files found gives 0.75.
        Return CDbl(covered) / total
    End Function

    Public Sub GenerateReportingCoverageReport()
        Dim report = New StringBuilder()
        report.AppendLine("Reporting Coverage Report")
        report.AppendLine($"Coverage: {(CalculateReportingCoverage):P2}")
        g.WriteAllText($"Reporting_Coverage_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub
    Public Sub GenerateAnalyticsReport()
        Dim report = New StringBuilder()
        report.AppendLine("System Analytics")
        report.AppendLine(GetPerformanceSummary())
        report.AppendLine(GetOptimizationSummary())
        report.AppendLine(GetMonitoringSummary())
        g.WriteAllText($"Analytics_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub

    ' Coverage: Proportion of predictive analytics coverage
    Public Function CalculateAnalyticsCoverage() As Double
        Dim covered As Integer = 0
        Dim total As Integer = 3
        If g.Exists($"Performance_Report_{DateTime.Now:yyyyMMdd}.txt") Then
            covered += 1
        End If
        If g.Exists($"Optimization_Report_{DateTime.Now:yyyyMMdd}.txt") Then
            covered += 1
        End If
        If g.Exists($"Monitoring_Report_{DateTime.Now:yyyyMMdd}.txt") Then
            covered += 1
        End If
        Return CDbl(covered) / total
    End Function

    Public Sub GenerateAnalyticsCoverageReport()
        Dim report = New StringBuilder()
        report.AppendLine("Analytics Coverage Report")
        report.AppendLine($"Coverage: {(CalculateAnalyticsCoverage):P2}")
        g.WriteAllText($"Analytics_Coverage_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub
    Public Sub GenerateFlowForecast()
        Dim report = New StringBuilder()
        report.AppendLine("Passenger Flow Forecast")
        ' Forecasts start one hour ahead and run to 24 hours ahead.
        For hour As Integer = 1 To 24
            Dim forecastTime = DateTime.Now.AddHours(hour)
            report.AppendLine($"Hour {hour}: {PredictFlow(forecastTime):F2} passengers")
        Next
        g.WriteAllText($"Forecast_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub

    ' Evaluating the accuracy of flow forecast
    Public Function CalculateForecastAccuracy() As Double
        Dim correct As Integer = 0
        Dim total As Integer = 0
        For Each reading In flowHistory
            Dim forecast = PredictFlow(reading.Key.AddHours(-1))
            ' Each reading is checked against the forecast for one hour before its own time. A hit
            ' needs the gap to be strictly under modelParameters.PredictionTolerance times the reading, so a reading of zero or
            ' less never counts as correct.
            If Math.Abs(forecast - reading.Value) < modelParameters.PredictionTolerance * reading.Value Then correct += 1
            total += 1
        Next
        ' With no readings the accuracy is 0, not a division by zero.
        If total = 0 Then Return 0
        Return CDbl(correct) / total
    End Function

    Public Sub GenerateForecastAccuracyReport()
        Dim report = New StringBuilder()
        report.AppendLine("Forecast Accuracy Report")
        report.AppendLine($"Accuracy: {CalculateForecastAccuracy:P2}")
        g.WriteAllText($"Forecast_Accuracy_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub

    Public Sub RunSchedulingCycle()
        GenerateMaintenanceSchedule()
        GenerateUpgradeSchedule()
        RunNightMaintenance()
    End Sub

    ' Coverage: Proportion of scheduled systems
    Public Function CalculateSchedulingEfficiency() As Double
        Dim scheduled As Integer = 0
        Dim total As Integer = elevatorStates.Count * 2
        If g.Exists($"Maintenance_Schedule_{DateTime.Now:yyyyMMdd}.txt") Then
            scheduled += elevatorStates.Count
        End If
        If g.Exists($"Upgrade_Schedule_{DateTime.Now:yyyyMMdd}.txt") Then
            scheduled += elevatorStates.Count
        End If
        Return CDbl(scheduled) / total
    End Function

    Public Sub GenerateSchedulingEfficiencyReport()
        Dim report = New StringBuilder()
        report.AppendLine("Scheduling Efficiency Report")
        report.AppendLine($"Efficiency: {(CalculateSchedulingEfficiency):P2}")
        g.WriteAllText($"Scheduling_Efficiency_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub

    Public Sub SynchronizeIntegration()
        ' The entry is appended before validation, so ValidateIntegration reads the line just written.
        LogIntegrationSync()
        ValidateIntegration()
    End Sub

    Private Sub LogIntegrationSync()
        ' One line a sync, dated as ValidateIntegration looks for it.
        Dim syncEntry As Object = $"Sync at {DateTime.Now:yyyy-MM-dd HH:mm:ss}: {GetPerformanceSummary().Replace(Environment.NewLine, " ").Trim()}"
        g.AppendAllText("Integration_Sync.txt", CStr(syncEntry) & vbCrLf)
    End Sub

    Public Sub ValidateIntegration()
        Dim file As String = "Integration_Sync.txt"
        If g.Exists(file) Then
            Dim lines As String() = g.ReadAllLines(file)
            Dim lastSync = CStr(lines.Last())
            If lastSync.Contains(DateTime.Now.ToString("yyyy-MM-dd")) Then
                Console.WriteLine("Integration validated")
            End If
        End If
    End Sub

    ' Coverage: Proportion of integrated systems with validation
    Public Function CalculateIntegrationSuccessRate() As Double
        Dim validated = 0
        Dim total = 0
        If g.Exists("Integration_Sync.txt") Then
            Dim syncEntries = CType(g.ReadAllLines("Integration_Sync.txt"), String())
            For Each entry In syncEntries
                total += 1
                If entry.Contains("Sync at") Then validated += 1
            Next
        End If
        If total = 0 Then Return 0
        Return CDbl(validated) / total
    End Function

    Public Sub GenerateIntegrationReport()
        Dim report = New StringBuilder()
        report.AppendLine("Integration Report")
        report.AppendLine($"Success Rate: {CalculateIntegrationSuccessRate():P2}")
        ' The count is 0 when the sync file does not exist.
        report.AppendLine($"Sync Entries: {If(g.Exists("Integration_Sync.txt"), g.ReadAllLines("Integration_Sync.txt").Length, 0)}")
        g.WriteAllText($"Integration_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub

    Public Sub CorrectIfUnhealthy()
        ' The correction RestoreService(0) runs whenever IsSystemHealthy is false, so either metric at or below its
        ' threshold triggers it.
        If Not IsSystemHealthy() Then
            RestoreService(0)
        End If
    End Sub

    ''' <summary>
    ''' Both thresholds are strict, so a value of exactly 0.95 or 0.8 fails. AndAlso skips CalculateSatisfaction when
    ''' CalculateReliability already fails.
    ''' </summary>
    Public Function IsSystemHealthy() As Boolean
        Return CalculateReliability() > 0.95 AndAlso CalculateSatisfaction() > 0.8
    End Function

    ''' <summary>
    ''' The correction CorrectInvalidConfiguration and CorrectIfUnhealthy run: the seconds per floor are set again from the load (AdjustSpeedForLoad),
    ''' which leaves SecondsPerFloor positive, and every car is put back into service at floor targetFloor, raised to 1
    ''' as PredictNextFloor raises floor 0 and kept within numFloors, so the callers' 0 sends them to floor 1.
    ''' </summary>
    Private Sub RestoreService(ByVal targetFloor As Integer)
        AdjustSpeedForLoad()
        Dim floor As Integer = Math.Max(1, Math.Min(numFloors, targetFloor))
        For Each elevatorId As Integer In elevatorStates.Keys
            elevatorStates(elevatorId) = "IDLE"
            MoveElevator(elevatorId, floor)
        Next
    End Sub
End Class
