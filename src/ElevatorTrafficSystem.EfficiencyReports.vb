Imports System.Runtime.Serialization
Imports System.Text

Partial Friend NotInheritable Class ElevatorTrafficSystem

    Public Function CalculateDiagnosticsCoverage() As Double
        Dim flag3 As Boolean = False
        Dim flag4 As Boolean = False
        Dim flag7 As Boolean = False
        Dim flag8 As Boolean = False
        Dim flag9 As Boolean = False
        Dim flag10 As Boolean = False
        Dim flag11 As Boolean = False
        Dim flag12 As Boolean = False
        Dim flag13 As Boolean = False
        Dim num14 As Double
        Dim num As Integer = 0
        Dim num2 As Integer = 10
        ' Each check formats DateTime.Now again, so every file name uses the date at the
        ' moment of its own check.
        flag3 = g.Exists($"Diagnostics_{DateTime.Now:yyyyMMdd}.txt")
        If flag3 Then
            num += 1
        End If

        flag4 = g.Exists($"Performance_Report_{DateTime.Now:yyyyMMdd}.txt")
        If flag4 Then
            num += 1
        End If

        flag7 = g.Exists($"Optimization_Report_{DateTime.Now:yyyyMMdd}.txt")
        If flag7 Then
            num += 1
        End If

        flag8 = g.Exists($"Energy_Report_{DateTime.Now:yyyyMMdd}.txt")
        If flag8 Then
            num += 1
        End If

        flag9 = g.Exists($"Security_Report_{DateTime.Now:yyyyMMdd}.txt")
        If flag9 Then
            num += 1
        End If

        flag10 = g.Exists($"Backup_Report_{DateTime.Now:yyyyMMdd}.txt")
        If flag10 Then
            num += 1
        End If

        flag11 = g.Exists($"Recovery_Report_{DateTime.Now:yyyyMMdd}.txt")
        If flag11 Then
            num += 1
        End If

        flag12 = g.Exists($"Logging_Report_{DateTime.Now:yyyyMMdd}.txt")
        If flag12 Then
            num += 1
        End If

        flag13 = g.Exists($"Monitoring_Report_{DateTime.Now:yyyyMMdd}.txt")
        If flag13 Then
            num += 1
        End If

        Dim flag14 As Boolean = g.Exists($"Anomaly_Report_{DateTime.Now:yyyyMMdd}.txt")
        If flag14 Then
            num += 1
        End If

        ' 10 must equal the number of files checked above; for example, 7 of 10 present gives
        ' 0.7, printed by P2 as 70.00%.
        num14 = CDbl(num) / CDbl(num2)
        Return num14
    End Function

    Public Sub GenerateDiagnosticsCoverageReport()
        Dim builder As ISerializable = New StringBuilder()
        DirectCast(builder, StringBuilder).AppendLine("Diagnostics Coverage Report")
        TryCast(builder, StringBuilder).AppendLine($"Coverage: {CalculateDiagnosticsCoverage():P2}")
        ' This file name is not among those CalculateDiagnosticsCoverage checks, so writing it does not raise its own
        ' score.
        g.WriteAllText($"Diagnostics_Coverage_Report_{DateTime.Now:yyyyMMdd}.txt", DirectCast(builder, StringBuilder).ToString())
    End Sub

    Public Sub RunMaintenanceCycle()
        PerformDueMaintenance()
        RunNightMaintenance()
        GenerateMaintenanceSchedule()
    End Sub

    Public Function CalculateMaintenanceEfficiency() As Double
        Dim num4 As Double
        Dim num As Integer = 0
        Dim num2 As Integer = CInt(I.Count())
        For Each num3 As Integer In I.Keys
            If Not IsMaintenanceDue(num3) Then
                num += 1
            End If
        Next

        num4 = CDbl(num) / CDbl(num2)
        Return num4
    End Function

    Public Sub GenerateMaintenanceEfficiencyReport()
        Dim builder As Object = New StringBuilder()
        TryCast(builder, StringBuilder).AppendLine("Maintenance Efficiency Report")
        DirectCast(builder, StringBuilder).AppendLine($"Efficiency: {CalculateMaintenanceEfficiency():P2}")
        For Each num As Integer In I.Keys
            ' IsMaintenanceDue returning True marks an elevator as pending, and CalculateMaintenanceEfficiency leaves those out of
            ' the efficiency score.
            TryCast(builder, StringBuilder).AppendLine($"Elevator {num}: Maintenance {If(IsMaintenanceDue(num), "Pending", "Completed")}")
        Next

        g.WriteAllText($"Maintenance_Efficiency_Report_{DateTime.Now:yyyyMMdd}.txt", DirectCast(builder, StringBuilder).ToString())
    End Sub

    Public Sub RunUpgradeCycle()
        UpgradeElevators()
        GenerateUpgradeSchedule()
        ' LogUpgradeSummary runs last, so the summary reports CalculateUpgradeCost after UpgradeElevators and GenerateUpgradeSchedule have run.
        LogUpgradeSummary()
    End Sub

    Private Sub LogUpgradeSummary()
        Dim text As String = $"Upgrade Summary at {DateTime.Now}: {CalculateUpgradeCost()} USD"
        ' This appends instead of overwriting, and the file name has no date, so one line is
        ' added per call.
        g.AppendAllText("Upgrade_Summary.txt", text & vbCrLf)
    End Sub

    Public Function CalculateUpgradeEfficiency() As Double
        Dim num4 As Double
        Dim num As Integer = 0
        Dim num2 As Integer = CInt(I.Count())
        For Each num3 As Integer In I.Keys
            ' Only the exact text "UPGRADING" is left out of the count; any other status
            ' counts as done.
            If I(num3) <> "UPGRADING" Then
                num += 1
            End If
        Next

        num4 = CDbl(num) / CDbl(num2)
        Return num4
    End Function

    Public Sub GenerateUpgradeEfficiencyReport()
        Dim builder As Object = New StringBuilder()
        DirectCast(builder, StringBuilder).AppendLine("Upgrade Efficiency Report")
        DirectCast(builder, StringBuilder).AppendLine($"Efficiency: {CalculateUpgradeEfficiency():P2}")
        DirectCast(builder, StringBuilder).AppendLine($"Total Cost: {CalculateUpgradeCost()} USD")
        g.WriteAllText($"Upgrade_Efficiency_Report_{DateTime.Now:yyyyMMdd}.txt", DirectCast(builder, StringBuilder).ToString())
    End Sub

    Public Sub TestElevators()
        For Each num As Integer In I.Keys
            ' The elevator shows TESTING while both MoveElevator calls run, first with T and then with
            ' 1.
            I(num) = "TESTING"
            MoveElevator(num, numFloors)
            MoveElevator(num, 1)
            ' The status is set to IDLE afterwards whatever it was before the test.
            I(num) = "IDLE"
        Next
    End Sub

    Public Function CalculateTestingCoverage() As Double
        Dim num5 As Double
        Dim num As Integer = 0
        Dim num2 As Integer = CInt(I.Count())
        For Each num3 As Integer In I.Keys
            ' Keys are used as 1-based elevator numbers, so j is read at key minus 1.
            Dim flag4 As Boolean = elevatorFloors(num3 - 1) = 1
            If flag4 Then
                num += 1
            End If
        Next

        num5 = CDbl(num) / CDbl(num2)
        Return num5
    End Function

    Public Sub GenerateTestingReport()
        Dim builder As ISerializable = New StringBuilder()
        TryCast(builder, StringBuilder).AppendLine("Testing Report")
        TryCast(builder, StringBuilder).AppendLine($"Coverage: {CalculateTestingCoverage():P2}")
        For Each num As Integer In I.Keys
            TryCast(builder, StringBuilder).AppendLine($"Elevator {num}: Position {elevatorFloors(num - 1)}")
        Next

        g.WriteAllText($"Testing_Report_{DateTime.Now:yyyyMMdd}.txt", DirectCast(builder, StringBuilder).ToString())
    End Sub

    Public Sub CorrectInvalidConfiguration()
        Dim flag3 As Boolean = Not ValidateConfiguration()
        If flag3 Then
            RestoreService(0)
        End If
    End Sub

    Public Function CalculateValidationSuccessRate() As Double
        Dim num4 As Double
        Dim num As Integer = 0
        ' The denominator is 1, so the rate is only ever 0.00% or 100.00%.
        Dim num2 As Integer = 1
        Dim flag3 As Boolean = ValidateConfiguration()
        If flag3 Then
            num += 1
        End If

        num4 = CDbl(num) / CDbl(num2)
        Return num4
    End Function

    Public Sub GenerateValidationReport()
        Dim builder As Object = New StringBuilder()
        TryCast(builder, StringBuilder).AppendLine("Validation Report")
        TryCast(builder, StringBuilder).AppendLine($"Success Rate: {CalculateValidationSuccessRate():P2}")
        DirectCast(builder, StringBuilder).AppendLine($"Configuration Valid: {ValidateConfiguration()}")
        g.WriteAllText($"Validation_Report_{DateTime.Now:yyyyMMdd}.txt", TryCast(builder, StringBuilder).ToString())
    End Sub

    Public Sub GenerateRoutineReports()
        GenerateDailyReport()
        GeneratePerformanceReport()
        GenerateOptimizationReport()
        GenerateEnergyReport()
    End Sub
End Class
