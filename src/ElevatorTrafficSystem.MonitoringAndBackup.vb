' Runs periodic security, alert and anomaly checks over the elevators, writes day-stamped text
' reports, and takes and restores timestamped state backups. Security checks mark elevators
' "LOCKED" in elevatorStates, and the incident count, the security report and the monitoring
' summary all read that same marker back. Each Generate*Report method builds its text in a
' StringBuilder, mostly from a Get*Summary or count method, and passes it to g.WriteAllText.
' Backups rely on SaveState producing a State_ file whose second-level stamp matches the one
' BackupState rebuilds, and both restore and recovery go through LoadState.
Imports System.Text
Imports System.Threading

Partial Friend NotInheritable Class ElevatorTrafficSystem

    ''' <summary>
    ''' Each breach overwrites the elevator's state with "LOCKED" and reports it; elevators with no
    ''' breach keep their current state, so a lock persists until other code changes the state.
    ''' </summary>
    Public Sub RunSecurityCheck()
        Dim elevatorId As Integer
        For Each elevatorId In elevatorStates.Keys
            If IsSecurityBreach(elevatorId) Then
                elevatorStates(elevatorId) = "LOCKED"
                ReportLock(elevatorId)
            End If
        Next
    End Sub

    Private Sub ReportLock(ByVal elevatorId As Integer)
        Console.WriteLine(String.Format("Lock in Elevator {0} at {1}", elevatorId, DateTime.Now))
    End Sub

    Public Function IsSecurityBreach(ByVal elevatorId As Integer) As Boolean
        ' Rnd() returns a value in [0, 1), so about 1 check in 100 comes back True, and each
        ' elevator is checked once per RunSecurityCheck pass.
        Return Rnd() < 0.01
    End Function

    Public Function CountSecurityIncidents() As Integer
        ' Counts elevators whose state is "LOCKED" right now, not lock events over time: an
        ' elevator locked in two separate passes counts once.
        Dim incidents As Integer = 0
        Dim elevatorId As Integer
        For Each elevatorId In elevatorStates.Keys
            ' Exact, case-sensitive match on the "LOCKED" status written by RunSecurityCheck; change both
            ' together.
            If elevatorStates(elevatorId) = "LOCKED" Then
                incidents += 1
            End If
        Next
        Return incidents
    End Function

    Public Sub GenerateSecurityReport()
        Dim r = New StringBuilder()
        r.AppendLine("Security Report")
        ' The total and the per-elevator lines below use the same "LOCKED" test, so the total
        ' equals the number of Elevator lines; the time on each line is taken while the report is
        ' built.
        r.AppendLine(String.Format("Total Incidents: {0}", CountSecurityIncidents()))
        Dim elevatorId As Integer
        For Each elevatorId In elevatorStates.Keys
            If elevatorStates(elevatorId) = "LOCKED" Then
                r.AppendLine(String.Format("Elevator {0}: Locked at {1}", elevatorId, DateTime.Now))
            End If
        Next

        ' The name carries only the date, so reports built twice on one day get the same name.
        g.WriteAllText(String.Format("Security_Report_{0:yyyyMMdd}.txt", DateTime.Now), r.ToString())
    End Sub

    Public Sub RestartIfUptimeLow()
        If CalculateUptime() < 0.95 Then
            RestartSystem()
        End If
    End Sub

    Public Function GetPerformanceSummary() As String
        Dim r = New StringBuilder()
        ' P2 multiplies by 100, so an uptime of 0.9512 prints as 95.12 %; CalculateUptime is read
        ' as a fraction, the same scale as the 0.95 threshold in RestartIfUptimeLow.
        r.AppendLine(String.Format("Uptime: {0:P2}", CalculateUptime()))
        r.AppendLine(String.Format("Response Time: {0:F2} seconds", monitor.GetAverageResponseTime()))
        r.AppendLine(String.Format("Efficiency: {0:F2} passengers/second", CalculateEfficiency()))
        Return r.ToString()
    End Function

    Public Sub GeneratePerformanceReport()

        Dim r = New StringBuilder()

        r.AppendLine("Performance Report")

        ' The summary already ends with a newline and AppendLine adds another, so the report text
        ' ends with a blank line.
        r.AppendLine(GetPerformanceSummary())

        g.WriteAllText(String.Format("Performance_Report_{0:yyyyMMdd}.txt", DateTime.Now), r.ToString())
    End Sub

    Public Sub RunOptimizationCycle()
        MoveToPredictedFloors()
        RepositionIdleElevators()
        RunNightMaintenance()
    End Sub

    Public Function GetOptimizationSummary() As String
        Dim r = New StringBuilder()
        r.AppendLine(String.Format("Energy Savings: {0:F2} kWh", CalculateEnergySavings()))
        r.AppendLine(String.Format("Wait Time: {0:F2} seconds", CalculateAverageWaitTime()))
        r.AppendLine(String.Format("Satisfaction: {0:F2}", CalculateSatisfaction()))
        Return r.ToString()
    End Function

    Public Sub GenerateOptimizationReport()
        Dim r = New StringBuilder()

        r.AppendLine("Optimization Report")
        r.AppendLine(GetOptimizationSummary())

        g.WriteAllText(String.Format("Optimization_Report_{0:yyyyMMdd}.txt", DateTime.Now), r.ToString())
    End Sub

    Public Sub RunMonitoringLoop()

        ' running is never set to False, so the loop only ends if an exception escapes, and it
        ' blocks the calling thread; callers that must carry on need to start it on a separate
        ' thread.
        Dim running = True

        While running

            monitor.CheckForAlerts()
            DetectAnomalies()
            RunSecurityCheck()
            ' 60000 ms gives one pass per minute, so each elevator has about a 1 in 100 chance of
            ' being locked each minute.
            Thread.Sleep(60000)

        End While

    End Sub

    Public Function GetMonitoringSummary() As String
        Dim r = New StringBuilder()
        ' F4 keeps small rates visible: 0.00123 alerts/minute prints as 0.0012.
        r.AppendLine(String.Format("Alert Frequency: {0:F4} alerts/minute", monitor.GetAlertFrequency()))
        r.AppendLine(String.Format("Anomaly Frequency: {0:P2}", CalculateAnomalyFrequency()))
        r.AppendLine(String.Format("Security Incidents: {0}", CountSecurityIncidents()))
        Return r.ToString()
    End Function

    Public Sub GenerateMonitoringReport()

        Dim r = New StringBuilder()
        r.AppendLine("Monitoring Report")
        r.AppendLine(GetMonitoringSummary())

        g.WriteAllText(String.Format("Monitoring_Report_{0:yyyyMMdd}.txt", DateTime.Now), r.ToString())

    End Sub

    Public Sub BackupState()
        ' SaveState must run first so that the State_ file for this second exists; the copy's
        ' source name is rebuilt from DateTime.Now below, so both stamps have to fall in the same
        ' second to match.
        SaveState()
        ' yyyyMMddHHmmss gives exactly 14 digits, the count the ? pattern in BackupFiles expects.
        Dim backupFileName As String = String.Format("Backup_{0:yyyyMMddHHmmss}.txt", DateTime.Now)
        g.Copy(String.Format("State_{0:yyyyMMddHHmmss}.txt", DateTime.Now), backupFileName)
    End Sub

    ' The backup files BackupState writes in the working directory (Backup_ and a 14-digit stamp, so
    ' Backup_Report_ files are left out).
    Private Function BackupFiles() As String()
        Return g.FileSystem.Directory.GetFiles(".", "Backup_??????????????.txt")
    End Function

    Public Function CountBackups() As Integer
        Dim backups As String() = BackupFiles()
        Return backups.Length
    End Function

    Public Sub GenerateBackupReport()

        Dim r = New StringBuilder()
        r.AppendLine("Backup Report")
        r.AppendLine(String.Format("Total Backups: {0}", CountBackups()))
        Dim backups As String() = BackupFiles()
        Dim backupIndex = 0

        While backupIndex < backups.Length
            r.AppendLine(String.Format("Backup: {0}", backups(backupIndex)))
            backupIndex += 1
        End While
        g.WriteAllText(String.Format("Backup_Report_{0:yyyyMMdd}.txt", DateTime.Now), r.ToString())

    End Sub

    Public Sub RestoreLatestBackup()
        ' The latest backup: the names carry the time, so the greatest name is the newest.
        Dim latestBackup As Object = BackupFiles().Max()
        If TypeOf latestBackup Is String Then
            LoadState((CStr(latestBackup)))
        End If
    End Sub

    Public Function CalculateRecoverySuccessRate() As Double
        Dim successCount As Integer = 0
        Dim attemptCount As Integer = 0
        Dim backups As String() = BackupFiles()
        ' A backup counts as a success when LoadState returns without an exception; any exception
        ' counts as a failure and is swallowed. Example: 4 backups with 1 throwing gives 3 / 4 =
        ' 0.75, shown as 75.00 %.
        For Each backupFile As Object In backups
            attemptCount += 1
            Try
                LoadState((CStr(backupFile)))
                successCount += 1
            Catch e As Exception
            End Try
        Next
        If attemptCount > 0 Then
            Return CDbl(successCount) / CDbl(attemptCount)
        Else
            ' With no backups this returns 0 instead of dividing 0 by 0, which for Double would
            ' give NaN.
            Return 0
        End If
    End Function

    Public Sub GenerateRecoveryReport()
        Dim r = New StringBuilder()
        r.AppendLine("Recovery Report")
        r.AppendLine(String.Format("Success Rate: {0:P2}", CalculateRecoverySuccessRate()))

        Dim backups As String() = BackupFiles()
        Dim backupIndex = 0

        While backupIndex < backups.Length
            r.AppendLine(String.Format("Backup: {0}", backups(backupIndex)))
            backupIndex += 1
        End While
        g.WriteAllText(String.Format("Recovery_Report_{0:yyyyMMdd}.txt", DateTime.Now), r.ToString())
    End Sub

    Public Sub LogSystemStatus()
        ' Replacing each newline with a space and trimming the trailing space turns the three
        ' summary lines into one, which keeps every log entry on a single line.
        Dim entry As Object = String.Format("System Status at {0}: {1}", DateTime.Now, GetPerformanceSummary().Replace(Environment.NewLine, " ").Trim())
        g.AppendAllText("System_Log.txt", CStr(entry) & vbCrLf)
    End Sub

    Public Sub GenerateLoggingReport()

        Dim r = New StringBuilder()
        r.AppendLine("Logging Report")
        ' Each LogSystemStatus entry is one line, so this counts the entries.
        r.AppendLine(String.Format("Log Entries: {0}", g.ReadAllLines("System_Log.txt").Length))

        g.WriteAllText(String.Format("Logging_Report_{0:yyyyMMdd}.txt", DateTime.Now), r.ToString())

    End Sub

    ''' <summary>
    ''' Writes these three reports in turn; the security, monitoring, backup, recovery and logging
    ''' reports are not part of this set.
    ''' </summary>
    Public Sub GenerateSystemHealthReports()

        GenerateDiagnosticsReport()
        GeneratePerformanceReport()
        GenerateOptimizationReport()

    End Sub

End Class
