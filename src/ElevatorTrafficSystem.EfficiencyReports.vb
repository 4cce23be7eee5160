Imports System.Runtime.Serialization
Imports System.Text

Partial Friend NotInheritable Class ElevatorTrafficSystem

    ''' <summary>
    ''' Returns the share of ten dated report files found for today, from 0 to 1; each found file
    ''' adds one to foundCount, and the order of the checks does not change the result.
    ''' </summary>
    Public Function CalculateDiagnosticsCoverage() As Double
        Dim hasDiagnostics As Boolean = False
        Dim hasPerformanceReport As Boolean = False
        Dim hasOptimizationReport As Boolean = False
        Dim hasEnergyReport As Boolean = False
        Dim hasSecurityReport As Boolean = False
        Dim hasBackupReport As Boolean = False
        Dim hasRecoveryReport As Boolean = False
        Dim hasLoggingReport As Boolean = False
        Dim hasMonitoringReport As Boolean = False
        Dim coverage As Double
        Dim foundCount As Integer = 0
        ' The denominator is a fixed count and is not derived from the checks below, so adding or
        ' removing a check also means changing this value.
        Dim checkedCount As Integer = 10
        ' Each check formats DateTime.Now again, so every file name uses the date at the
        ' moment of its own check.
        hasDiagnostics = g.Exists($"Diagnostics_{DateTime.Now:yyyyMMdd}.txt")
        If hasDiagnostics Then
            foundCount += 1
        End If

        hasPerformanceReport = g.Exists($"Performance_Report_{DateTime.Now:yyyyMMdd}.txt")
        If hasPerformanceReport Then
            foundCount += 1
        End If

        hasOptimizationReport = g.Exists($"Optimization_Report_{DateTime.Now:yyyyMMdd}.txt")
        If hasOptimizationReport Then
            foundCount += 1
        End If

        hasEnergyReport = g.Exists($"Energy_Report_{DateTime.Now:yyyyMMdd}.txt")
        If hasEnergyReport Then
            foundCount += 1
        End If

        hasSecurityReport = g.Exists($"Security_Report_{DateTime.Now:yyyyMMdd}.txt")
        If hasSecurityReport Then
            foundCount += 1
        End If

        hasBackupReport = g.Exists($"Backup_Report_{DateTime.Now:yyyyMMdd}.txt")
        If hasBackupReport Then
            foundCount += 1
        End If

        hasRecoveryReport = g.Exists($"Recovery_Report_{DateTime.Now:yyyyMMdd}.txt")
        If hasRecoveryReport Then
            foundCount += 1
        End If

        hasLoggingReport = g.Exists($"Logging_Report_{DateTime.Now:yyyyMMdd}.txt")
        If hasLoggingReport Then
            foundCount += 1
        End If

        hasMonitoringReport = g.Exists($"Monitoring_Report_{DateTime.Now:yyyyMMdd}.txt")
        If hasMonitoringReport Then
            foundCount += 1
        End If

        ' This check declares its flag inline instead of at the top, but it counts toward
        ' foundCount the same way as the nine before it.
        Dim hasAnomalyReport As Boolean = g.Exists($"Anomaly_Report_{DateTime.Now:yyyyMMdd}.txt")
        If hasAnomalyReport Then
            foundCount += 1
        End If

        ' 10 must equal the number of files checked above; for example, 7 of 10 present gives
        ' 0.7, printed by P2 as 70.00%.
        coverage = CDbl(foundCount) / CDbl(checkedCount)
        Return coverage
    End Function

    ''' <summary>
    ''' The builder is held through a base type and cast back to StringBuilder on every use; both
    ''' casts succeed because the object is a StringBuilder, and each append goes to that one
    ''' instance.
    ''' </summary>
    Public Sub GenerateDiagnosticsCoverageReport()
        Dim builder As ISerializable = New StringBuilder()
        DirectCast(builder, StringBuilder).AppendLine("Diagnostics Coverage Report")
        TryCast(builder, StringBuilder).AppendLine($"Coverage: {CalculateDiagnosticsCoverage():P2}")
        ' This file name is not among those CalculateDiagnosticsCoverage checks, so writing it does not raise its own
        ' score.
        g.WriteAllText($"Diagnostics_Coverage_Report_{DateTime.Now:yyyyMMdd}.txt", DirectCast(builder, StringBuilder).ToString())
    End Sub

    ''' <summary>
    ''' PerformDueMaintenance starts the hour-long completions without awaiting them, so
    ''' RunNightMaintenance and GenerateMaintenanceSchedule run while due cars still show
    ''' MAINTENANCE.
    ''' </summary>
    Public Sub RunMaintenanceCycle()
        PerformDueMaintenance()
        RunNightMaintenance()
        GenerateMaintenanceSchedule()
    End Sub

    ''' <summary>
    ''' Returns the share of elevators that IsMaintenanceDue reports as not due. For example, 3 of 4
    ''' gives 0.75. With no elevators, the Double division 0 / 0 gives NaN.
    ''' </summary>
    Public Function CalculateMaintenanceEfficiency() As Double
        Dim efficiency As Double
        Dim upToDateCount As Integer = 0
        Dim elevatorCount As Integer = CInt(elevatorStates.Count())
        For Each elevatorId As Integer In elevatorStates.Keys
            ' GetLastMaintenanceDate draws a new random date on each call, so calling this method
            ' twice can give different results for the same elevators.
            If Not IsMaintenanceDue(elevatorId) Then
                upToDateCount += 1
            End If
        Next

        efficiency = CDbl(upToDateCount) / CDbl(elevatorCount)
        Return efficiency
    End Function

    ''' <summary>
    ''' The score line and each per-elevator line call IsMaintenanceDue separately, so the number of
    ''' Pending lines need not match the printed efficiency.
    ''' </summary>
    Public Sub GenerateMaintenanceEfficiencyReport()
        Dim builder As Object = New StringBuilder()
        TryCast(builder, StringBuilder).AppendLine("Maintenance Efficiency Report")
        DirectCast(builder, StringBuilder).AppendLine($"Efficiency: {CalculateMaintenanceEfficiency():P2}")
        For Each elevatorId As Integer In elevatorStates.Keys
            ' IsMaintenanceDue returning True marks an elevator as pending, and CalculateMaintenanceEfficiency leaves those out of
            ' the efficiency score.
            TryCast(builder, StringBuilder).AppendLine($"Elevator {elevatorId}: Maintenance {If(IsMaintenanceDue(elevatorId), "Pending", "Completed")}")
        Next

        g.WriteAllText($"Maintenance_Efficiency_Report_{DateTime.Now:yyyyMMdd}.txt", DirectCast(builder, StringBuilder).ToString())
    End Sub

    Public Sub RunUpgradeCycle()
        UpgradeElevators()
        GenerateUpgradeSchedule()
        ' LogUpgradeSummary runs last, so the summary reports CalculateUpgradeCost after UpgradeElevators and GenerateUpgradeSchedule have run.
        LogUpgradeSummary()
    End Sub

    ''' <summary>
    ''' The timestamp uses DateTime's default format, and the cost is printed unformatted, followed
    ''' by the literal USD.
    ''' </summary>
    Private Sub LogUpgradeSummary()
        Dim text As String = $"Upgrade Summary at {DateTime.Now}: {CalculateUpgradeCost()} USD"
        ' This appends instead of overwriting, and the file name has no date, so one line is
        ' added per call.
        g.AppendAllText("Upgrade_Summary.txt", text & vbCrLf)
    End Sub

    ''' <summary>
    ''' Returns the share of elevators whose status is not UPGRADING. For example, 1 of 5 upgrading
    ''' gives 0.8, and with no elevators the result is NaN.
    ''' </summary>
    Public Function CalculateUpgradeEfficiency() As Double
        Dim efficiency As Double
        Dim notUpgradingCount As Integer = 0
        Dim elevatorCount As Integer = CInt(elevatorStates.Count())
        For Each elevatorId As Integer In elevatorStates.Keys
            ' Only the exact text "UPGRADING" is left out of the count; any other status
            ' counts as done.
            If elevatorStates(elevatorId) <> "UPGRADING" Then
                notUpgradingCount += 1
            End If
        Next

        efficiency = CDbl(notUpgradingCount) / CDbl(elevatorCount)
        Return efficiency
    End Function

    Public Sub GenerateUpgradeEfficiencyReport()
        Dim builder As Object = New StringBuilder()
        DirectCast(builder, StringBuilder).AppendLine("Upgrade Efficiency Report")
        DirectCast(builder, StringBuilder).AppendLine($"Efficiency: {CalculateUpgradeEfficiency():P2}")
        ' This line calls CalculateUpgradeCost again instead of reading Upgrade_Summary.txt, so it
        ' shows the cost at the time the report is written.
        DirectCast(builder, StringBuilder).AppendLine($"Total Cost: {CalculateUpgradeCost()} USD")
        g.WriteAllText($"Upgrade_Efficiency_Report_{DateTime.Now:yyyyMMdd}.txt", DirectCast(builder, StringBuilder).ToString())
    End Sub

    ''' <summary>
    ''' The last move targets floor 1, which is the floor CalculateTestingCoverage counts, so
    ''' running this before the coverage check is what raises that score.
    ''' </summary>
    Public Sub TestElevators()
        For Each elevatorId As Integer In elevatorStates.Keys
            ' The elevator shows TESTING while both MoveElevator calls run, first with numFloors and then with
            ' 1.
            elevatorStates(elevatorId) = "TESTING"
            MoveElevator(elevatorId, numFloors)
            MoveElevator(elevatorId, 1)
            ' The status is set to IDLE afterwards whatever it was before the test.
            elevatorStates(elevatorId) = "IDLE"
        Next
    End Sub

    ''' <summary>
    ''' Returns the share of elevators whose position is exactly floor 1. For example, 2 of 4 cars
    ''' at floor 1 gives 0.5.
    ''' </summary>
    Public Function CalculateTestingCoverage() As Double
        Dim coverage As Double
        Dim atGroundCount As Integer = 0
        Dim elevatorCount As Integer = CInt(elevatorStates.Count())
        For Each elevatorId As Integer In elevatorStates.Keys
            ' Keys are used as 1-based elevator numbers, so elevatorFloors is read at key minus 1.
            Dim atGroundFloor As Boolean = elevatorFloors(elevatorId - 1) = 1
            If atGroundFloor Then
                atGroundCount += 1
            End If
        Next

        coverage = CDbl(atGroundCount) / CDbl(elevatorCount)
        Return coverage
    End Function

    Public Sub GenerateTestingReport()
        Dim builder As ISerializable = New StringBuilder()
        TryCast(builder, StringBuilder).AppendLine("Testing Report")
        TryCast(builder, StringBuilder).AppendLine($"Coverage: {CalculateTestingCoverage():P2}")
        For Each elevatorId As Integer In elevatorStates.Keys
            ' Positions are read at key minus 1, the same mapping CalculateTestingCoverage uses,
            ' so keys must start at 1 and stay within elevatorFloors.
            TryCast(builder, StringBuilder).AppendLine($"Elevator {elevatorId}: Position {elevatorFloors(elevatorId - 1)}")
        Next

        g.WriteAllText($"Testing_Report_{DateTime.Now:yyyyMMdd}.txt", DirectCast(builder, StringBuilder).ToString())
    End Sub

    ''' <summary>
    ''' RestoreService clamps floor 0 up to floor 1, so an invalid configuration sets every car to
    ''' IDLE and sends it to floor 1 after the speed is adjusted for load.
    ''' </summary>
    Public Sub CorrectInvalidConfiguration()
        Dim isInvalid As Boolean = Not ValidateConfiguration()
        If isInvalid Then
            RestoreService(0)
        End If
    End Sub

    Public Function CalculateValidationSuccessRate() As Double
        Dim successRate As Double
        Dim validCount As Integer = 0
        ' The denominator is 1, so the rate is only ever 0.00% or 100.00%.
        Dim checkCount As Integer = 1
        ' ValidateConfiguration runs once here, and GenerateValidationReport calls it again, so
        ' the rate and the Valid line come from two separate calls.
        Dim isValid As Boolean = ValidateConfiguration()
        If isValid Then
            validCount += 1
        End If

        successRate = CDbl(validCount) / CDbl(checkCount)
        Return successRate
    End Function

    Public Sub GenerateValidationReport()
        Dim builder As Object = New StringBuilder()
        TryCast(builder, StringBuilder).AppendLine("Validation Report")
        TryCast(builder, StringBuilder).AppendLine($"Success Rate: {CalculateValidationSuccessRate():P2}")
        ' This is a second, independent call, so this line and the success rate above it come from
        ' different evaluations.
        DirectCast(builder, StringBuilder).AppendLine($"Configuration Valid: {ValidateConfiguration()}")
        g.WriteAllText($"Validation_Report_{DateTime.Now:yyyyMMdd}.txt", TryCast(builder, StringBuilder).ToString())
    End Sub

    ''' <summary>
    ''' GenerateEnergyReport writes under the Energy_Report date pattern that
    ''' CalculateDiagnosticsCoverage and CalculateReportingCoverage look for, so running this on the
    ''' same day can raise those scores.
    ''' </summary>
    Public Sub GenerateRoutineReports()
        GenerateDailyReport()
        GeneratePerformanceReport()
        GenerateOptimizationReport()
        GenerateEnergyReport()
    End Sub
End Class
