''' <summary>
''' Tests ElevatorTrafficSystem by reaching into its private fields through reflection: the model
''' parameters, the car floors list (zero-based), the car states dictionary (keyed 1 to 4) and the
''' flow history keyed by time. Each test builds a fresh system with NewSystem and edits those
''' fields directly to set up a case. It then calls the public methods and checks the fields, the
''' returned figures or the dated report files that the methods write to the working directory.
''' Randomness comes from VB's Rnd, so SeedRnd picks a seed whose next value falls in the case a
''' test needs. Endless loops run on background threads from Start, and Until polls for their
''' effects for up to five seconds.
''' </summary>
Public Class ElevatorTrafficSystemTests

    ' A new system whose cars cross 10,000 carFloors a second (SecondsPerFloor is the seconds per floor).
    Friend Shared Function NewSystem() As ElevatorTrafficSystem
        Dim sys As New ElevatorTrafficSystem()
        ' Tests that check timings set their own value afterwards, such as 2 in the response and
        ' metrics tests.
        Par(sys).SecondsPerFloor = 0.0001
        Return sys
    End Function

    Friend Shared Function Field(sys As Object, name As String) As Object
        ' Looks the field up on ElevatorTrafficSystem whatever object is passed, and
        ' ElevatorMonitorTests uses it too.
        Return GetType(ElevatorTrafficSystem).GetField(name, System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(sys)
    End Function

    ' Seeds Rnd on this thread so that its next value passes the test.
    Friend Shared Sub SeedRnd(test As Func(Of Single, Boolean))
        ' Tries seeds 1, 2, 3 and onward, so a test that no value in [0, 1) can satisfy never
        ' returns.
        Dim seed = 0
        Do
            seed += 1
            ' Calling Rnd(-1) before Randomize makes the sequence repeat for a given seed, so the
            ' value tested here is the same one produced after re-seeding.
            Rnd(-1)
            Randomize(seed)
        Loop Until test(Rnd())
        ' Re-seeding with the passing seed makes that value the next one the code under test
        ' draws.
        Rnd(-1)
        Randomize(seed)
    End Sub

    Friend Shared Function Par(sys As ElevatorTrafficSystem) As Lk63.f7BSd9m.ModelParameters
        Return Field(sys, "modelParameters")
    End Function

    Friend Shared Function Floors(sys As ElevatorTrafficSystem) As List(Of Integer)
        Return Field(sys, "elevatorFloors")
    End Function

    Friend Shared Function States(sys As ElevatorTrafficSystem) As IDictionary(Of Integer, String)
        Return Field(sys, "elevatorStates")
    End Function

    Friend Shared Function History(sys As ElevatorTrafficSystem) As IDictionary(Of Date, Integer)
        Return Field(sys, "flowHistory")
    End Function

    Friend Shared Function Today(name As String) As String
        ' The date is read at each call, so a name built before midnight differs from one built
        ' after it.
        Return $"{name}_{DateTime.Now:yyyyMMdd}.txt"
    End Function

    Friend Shared Sub Delete(ParamArray names As String())
        For Each name In names
            ' File.Delete raises no error for a missing file, so leftovers from earlier runs are
            ' cleared without a check.
            File.Delete(name)
        Next
    End Sub

    Friend Shared Function Until(condition As Func(Of Boolean)) As Boolean
        Dim watch = Diagnostics.Stopwatch.StartNew()
        ' Polls every 10 ms until the condition holds or about five seconds have passed.
        Do Until condition() OrElse watch.ElapsedMilliseconds > 5000
            Threading.Thread.Sleep(10)
        Loop
        ' Checks once more after the loop, so a condition that became true during the last sleep
        ' still counts.
        Return condition()
    End Function

    Friend Shared Function Start(job As Action) As Threading.Thread
        ' Background threads do not keep the test process alive, which matters for jobs that loop
        ' forever.
        Dim thread As New Threading.Thread(Sub() job()) With {.IsBackground = True}
        thread.Start()
        Return thread
    End Function

    <Fact>
    Public Sub FlowModel_LearnsFromTheHistoryAndForecasts()
        Delete(Today("Forecast"), Today("Forecast_Accuracy_Report"))
        Dim sys = NewSystem()
        ' Generation gives exactly 1000 readings.
        sys.GenerateFlowHistory()
        Dim flows = History(sys)
        Assert.Equal(1000, flows.Count)
        ' In the generated history, the first ten entries enumerated are the ten that
        ' GetMeanRecentFlow averages, to six decimal places.
        Assert.Equal(flows.Values.Take(10).Average(), sys.GetMeanRecentFlow(10), 6)
        Assert.InRange(sys.PredictFlow(DateTime.Now), 0.0, 100.0)
        ' A peak is any reading above 75.
        Assert.Equal(flows.Values.Where(Function(flow) flow > 75).Count(), sys.GetPeakTimes().Count)
        Dim tolerance = Par(sys).PredictionTolerance
        sys.OptimizeParameters()
        ' OptimizeParameters is expected to raise the prediction tolerance.
        Assert.True(Par(sys).PredictionTolerance > tolerance)
        Assert.InRange(sys.CalculatePredictionAccuracy(), 0.0, 1.0)
        sys.GenerateFlowForecast()
        sys.GenerateForecastAccuracyReport()
        Assert.Equal(25, File.ReadAllLines(Today("Forecast")).Length)
        Assert.Contains($"Accuracy: {sys.CalculateForecastAccuracy():P2}", File.ReadAllText(Today("Forecast_Accuracy_Report")))
        ' Readings appended in time order: the recent trend is the mean of the latest five.
        Dim trend = NewSystem()
        For index = 1 To 10
            History(trend).Add(DateTime.Now.AddMinutes(index), index)
        Next
        ' Keys one to ten minutes ahead hold the values 1 to 10, and the latest five are 6 to 10,
        ' so (6 + 7 + 8 + 9 + 10) / 5 = 8.
        Assert.Equal(8.0, trend.GetMeanRecentFlow(5))
    End Sub

    <Fact>
    Public Sub EmptyHistory_GivesZeroesNotErrors()
        Dim sys = NewSystem()
        ' With no readings, every average and ratio is 0 and no peaks are found.
        Assert.Equal(0.0, sys.GetMeanRecentFlow(10))
        Assert.Equal(0.0, sys.CalculatePredictionAccuracy())
        Assert.Equal(0.0, sys.CalculateForecastAccuracy())
        Assert.Equal(0.0, sys.CalculateAverageWaitTime())
        Assert.Equal(0.0, sys.CalculateEfficiency())
        Assert.Empty(sys.GetPeakTimes())
    End Sub

    <Theory>
    <InlineData(0, 3.0)>
    <InlineData(40, 2.5)>
    <InlineData(99, 2.0)>
    Public Sub LoadBands_SetTheSecondsPerFloor(flow As Integer, seconds As Double)
        Dim sys = NewSystem()
        ' Ten readings within the last ten minutes at a single flow: a flow of 0 gives 3 s a
        ' floor, 40 gives 2.5 and 99 gives 2.
        For index = 1 To 10
            History(sys).Add(DateTime.Now.AddMinutes(-index), flow)
        Next
        sys.AdjustSpeedForLoad()
        Assert.Equal(seconds, Par(sys).SecondsPerFloor)
    End Sub

    <Fact>
    Public Sub Dispatch_MovesTheCarsAndKeepsTheirStatuses()
        Dim sys = NewSystem()
        sys.GenerateFlowHistory()
        Dim carFloors = Floors(sys), st = States(sys)
        ' Car 2 is index 1 in the floors list and key 2 in the states, and moving it leaves it
        ' IDLE.
        sys.MoveElevator(2, 7)
        Assert.Equal(7, carFloors(1))
        Assert.Equal("IDLE", st(2))
        sys.MoveToPredictedFloors()
        Assert.Single(carFloors.Distinct())
        ' All cars share one floor, the predicted flow scaled to 40 floors and floored, never
        ' below 1: a flow of 50 gives floor 20, and a flow of 2 gives 0 and so floor 1.
        Assert.Equal(Math.Max(1, CInt(Math.Floor(sys.PredictFlow(DateTime.Now) * 40 / 100))), carFloors(0))
        sys.PlaceElevatorsAtBusiestFloors()
        ' Placement at the busiest floors puts the four cars on four different floors.
        Assert.Equal(4, carFloors.Distinct().Count())
        sys.SynchronizeElevators()
        Assert.Single(carFloors.Distinct())
        sys.ResetElevators()
        Assert.All(carFloors, Sub(value) Assert.Equal(1, value))
        sys.StartVipService()
        ' VIP service sends car 1 to floor 40 and marks it VIP_SERVICE.
        Assert.Equal(40, carFloors(0))
        Assert.Equal("VIP_SERVICE", st(1))
        Assert.InRange(sys.FindBusyFloor(1), 1, 40)
        ' Car 1 in VIP service leaves 3 of 4 cars available, so RestartIfUptimeLow resets the cars and the model.
        sys.RestartIfUptimeLow()
        Assert.All(st.Values, Sub(value) Assert.Equal("IDLE", value))
        ' The restart adds another 1000 generated readings to the 1000 made at the start.
        Assert.Equal(2000, History(sys).Count)
    End Sub

    <Fact>
    Public Sub Incidents_AreKeptCountedAndReported()
        Delete(Today("Overload_Report"), Today("Security_Report"))
        Dim sys = NewSystem()
        Dim carFloors = Floors(sys), st = States(sys)
        sys.MoveElevator(3, 9)
        sys.TriggerEmergency(3)
        ' TriggerEmergency brings car 3 back from floor 9 to floor 1.
        Assert.Equal(1, carFloors(2))
        Assert.Equal("EMERGENCY", st(3))
        ' Three of the four cars are outside emergency, which gives 0.75.
        Assert.Equal(0.75, sys.CalculateReliability())
        ' A load of 0 to 99 passengers: 20, the capacity, is no overload; above it is one.
        SeedRnd(Function(r) Math.Floor(r * 25 * 4) = 20)
        sys.CheckOverload(2)
        Assert.Equal(0, sys.CountOverloads())
        SeedRnd(Function(r) Math.Floor(r * 25 * 4) > 20)
        ' A load above 20 counts one overload for car 2.
        sys.CheckOverload(2)
        Assert.Equal(1, sys.CountOverloads())
        sys.GenerateOverloadReport()
        Assert.Contains("Elevator 2: Overloaded", File.ReadAllText(Today("Overload_Report")))
        Dim passes = 0
        ' Security incidents are random, so the check repeats until one is found or 5000 passes
        ' have run.
        Do While sys.CountSecurityIncidents() = 0 AndAlso passes < 5000
            sys.RunSecurityCheck()
            passes += 1
        Loop
        Assert.True(sys.CountSecurityIncidents() > 0)
        sys.GenerateSecurityReport()
        Assert.Contains($"Total Incidents: {sys.CountSecurityIncidents()}", File.ReadAllText(Today("Security_Report")))
        sys.ShutDownElevators()
        Assert.All(st.Values, Sub(value) Assert.Equal("OFFLINE", value))
        ' With all four cars OFFLINE, the uptime is 0.
        Assert.Equal(0.0, sys.CalculateUptime())
    End Sub

    <Fact>
    Public Sub Maintenance_IsDueAfterThirtyDays()
        Dim sys = NewSystem()
        For seed = 1 To 60
            ' Re-seeding before each call makes GetLastMaintenanceDate and IsMaintenanceDue draw
            ' the same random value, so days is the same age that IsMaintenanceDue judges.
            Rnd(-1)
            Randomize(seed)
            Dim days = Math.Round((DateTime.Now - sys.GetLastMaintenanceDate(1)).TotalDays)
            Rnd(-1)
            Randomize(seed)
            ' At exactly 30 days the answer hangs on the ticks between the two calls.
            If days <> 30 Then Assert.Equal(days > 30, sys.IsMaintenanceDue(1))
        Next
    End Sub

    <Fact>
    Public Sub MaintenanceAndUpgrades_ScheduleCostAndTakeTheCars()
        Delete(Today("Maintenance_Schedule"), Today("Upgrade_Schedule"), Today("Scheduling_Efficiency_Report"), Today("Maintenance_Efficiency_Report"), Today("Upgrade_Efficiency_Report"))
        Dim sys = NewSystem()
        ' No schedules exist yet, so the scheduling efficiency is 0; after both schedules are
        ' written it is 1.
        Assert.Equal(0.0, sys.CalculateSchedulingEfficiency())
        sys.GenerateMaintenanceSchedule()
        sys.GenerateUpgradeSchedule()
        Assert.Equal(4, File.ReadAllLines(Today("Maintenance_Schedule")).Length)
        Assert.Equal(1.0, sys.CalculateSchedulingEfficiency())
        sys.GenerateSchedulingEfficiencyReport()
        Assert.Contains("Efficiency: 100.00", File.ReadAllText(Today("Scheduling_Efficiency_Report")))
        ' The upgrade cost is 20000 here, and the maintenance cost is always a whole multiple of
        ' 1000.
        Assert.Equal(20000.0, sys.CalculateUpgradeCost())
        Assert.Equal(0.0, sys.CalculateMaintenanceCost() Mod 1000)
        Assert.InRange(sys.CalculateMaintenanceEfficiency(), 0.0, 1.0)
        sys.GenerateMaintenanceEfficiencyReport()
        Assert.Equal(6, File.ReadAllLines(Today("Maintenance_Efficiency_Report")).Length)
        ' PerformDueMaintenance returns while a due car's hour of maintenance runs; RunUpgradeCycle (two hours a car) on a
        ' background thread: the states they set first. Car 1 is made due by seeding Rnd.
        Dim st = States(sys), carFloors = Floors(sys)
        sys.MoveElevator(1, 5)
        Dim check = Start(Sub()
                              ' Seeding happens on the worker thread because that is where
                              ' PerformDueMaintenance draws from Rnd, and the chosen value makes
                              ' floor(r × 60) exceed 30.
                              SeedRnd(Function(r) Math.Floor(r * 60) > 30)
                              sys.PerformDueMaintenance()
                          End Sub)
        Assert.True(Until(Function() Not check.IsAlive))
        ' Car 1, moved to floor 5 earlier, is back at floor 1 in MAINTENANCE.
        Assert.True(st(1) = "MAINTENANCE" AndAlso carFloors(0) = 1)
        ' A separate system keeps the upgrade cycle's cars apart from the maintenance case's cars.
        Dim other = NewSystem()
        Start(AddressOf other.RunUpgradeCycle)
        Assert.True(Until(Function() States(other)(1) = "UPGRADING"))
        ' With car 1 UPGRADING, the upgrade efficiency reads 0.75.
        Assert.Equal(0.75, other.CalculateUpgradeEfficiency())
        other.GenerateUpgradeEfficiencyReport()
        Assert.Contains("Efficiency: 75.00", File.ReadAllText(Today("Upgrade_Efficiency_Report")))
    End Sub

    <Fact>
    Public Sub Calibration_BringsTheCarsToTheEndsAndClearsOverloads()
        Delete(Today("Testing_Report"), Today("Synchronization_Report"), Today("Calibration_Report"))
        Dim sys = NewSystem()
        Dim st = States(sys)
        sys.MoveElevator(2, 9)
        ' With car 2 at floor 9, three of the four cars pass each check, which gives 0.75 for
        ' each.
        Assert.Equal(0.75, sys.CalculateCalibrationAccuracy())
        Assert.Equal(0.75, sys.CalculateTestingCoverage())
        Assert.Equal(0.75, sys.CalculateSynchronizationAccuracy())
        st(2) = "OVERLOADED"
        ' Calibration also clears car 2's OVERLOADED state.
        sys.CalibrateElevators()
        Assert.Equal(1.0, sys.CalculateCalibrationAccuracy())
        Assert.Equal(0, sys.CountOverloads())
        sys.MoveElevator(3, 40)
        ' Floor 40 counts as calibrated, just as floor 1 does.
        Assert.Equal(1.0, sys.CalculateCalibrationAccuracy())
        sys.TestElevators()
        Assert.Equal(1.0, sys.CalculateTestingCoverage())
        ' TestElevators leaves every car IDLE.
        Assert.All(st.Values, Sub(value) Assert.Equal("IDLE", value))
        sys.GenerateCalibrationReport()
        Assert.Contains("Accuracy: 100.00", File.ReadAllText(Today("Calibration_Report")))
        sys.GenerateTestingReport()
        sys.GenerateSynchronizationReport()
        ' Car 4 was never moved, so it reports floor 1.
        Assert.Contains("Elevator 4: Position 1", File.ReadAllText(Today("Testing_Report")))
        Assert.Contains("Accuracy: 100.00", File.ReadAllText(Today("Synchronization_Report")))
    End Sub

    <Fact>
    Public Sub Metrics_FollowTheCarsAndTheReportsCoverEachOther()
        Delete({"Report", "Performance_Report", "Optimization_Report", "Energy_Report", "Scalability_Report", "Metrics", "Diagnostics", "Analytics",
                "Reporting_Coverage_Report", "Analytics_Coverage_Report"}.Select(Function(name) Today(name)).ToArray())
        Dim sys = NewSystem()
        sys.GenerateFlowHistory()
        Par(sys).SecondsPerFloor = 2
        Dim carFloors = Floors(sys)
        ' The cars stand at floors 3, 7, 2 and 2, at 2 s a floor.
        carFloors(0) = 3
        carFloors(1) = 7
        carFloors(2) = 2
        carFloors(3) = 2
        Assert.Equal(18.0, sys.CalculateTotalTravelTime())
        ' The energy use is 0.9 kWh, and the savings are 16 minus that figure.
        Assert.Equal(0.9, sys.EstimateEnergyUsage(), 6)
        Assert.Equal(16.0 - 0.9, sys.CalculateEnergySavings(), 6)
        ' Efficiency is the total number of passengers in the history divided by the 18 s travel
        ' time.
        Assert.Equal(History(sys).Values.Sum() / 18.0, sys.CalculateEfficiency(), 6)
        ' Car 3 is the idle car nearest floor 1: 1 floor * 2 s + 5.
        Assert.Equal(7.0, sys.CalculateAverageWaitTime(), 6)
        ' Coverage is 0 before any routine report and 1 after them.
        Assert.Equal(0.0, sys.CalculateReportingCoverage())
        sys.GenerateRoutineReports()
        Assert.Equal(1.0, sys.CalculateReportingCoverage())
        Assert.Contains("Elevator 2 Status: IDLE at Floor 7", File.ReadAllText(Today("Report")))
        sys.GenerateMonitoringReport()
        Assert.Equal(1.0, sys.CalculateAnalyticsCoverage())
        sys.GenerateMetricsReport()
        Assert.Contains("Energy Consumption: 0.90 kWh", File.ReadAllText(Today("Metrics")))
        sys.GenerateSystemHealthReports()
        Assert.Contains("Energy Usage: 0.90 kWh", File.ReadAllText(Today("Diagnostics")))
        sys.GenerateAnalyticsReport()
        Assert.Contains($"Anomaly Frequency: {sys.CalculateAnomalyFrequency():P2}", File.ReadAllText(Today("Analytics")))
        sys.GenerateReportingCoverageReport()
        Assert.Contains("Coverage: 100.00", File.ReadAllText(Today("Reporting_Coverage_Report")))
        sys.GenerateAnalyticsCoverageReport()
        Assert.Contains("Coverage: 100.00", File.ReadAllText(Today("Analytics_Coverage_Report")))
        sys.GenerateScalabilityReport()
        Assert.Contains("Data Points: 1000", File.ReadAllText(Today("Scalability_Report")))
        ' Splitting on both CRLF and LF and dropping empty entries leaves 24 lines whichever
        ' newline the report uses.
        Assert.Equal(24, sys.GetHourlyPassengerReport().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
    End Sub

    <Fact>
    Public Sub Correction_RestoresTheTimingAndTheService()
        Delete(Today("Validation_Report"))
        Dim sys = NewSystem()
        ' Zero seconds per floor fails validation.
        Par(sys).SecondsPerFloor = 0
        Assert.False(sys.ValidateConfiguration())
        Assert.Equal(0.0, sys.CalculateValidationSuccessRate())
        sys.GenerateValidationReport()
        Assert.Contains("Configuration Valid: False", File.ReadAllText(Today("Validation_Report")))
        sys.CorrectInvalidConfiguration()
        Assert.True(sys.ValidateConfiguration())
        sys.TriggerEmergency(2)
        ' One car in emergency makes the system unhealthy, and the correction returns every car to
        ' IDLE.
        Assert.False(sys.IsSystemHealthy())
        sys.CorrectIfUnhealthy()
        Assert.All(States(sys).Values, Sub(value) Assert.Equal("IDLE", value))
    End Sub

    <Fact>
    Public Sub State_IsSavedBackedUpAndRecovered()
        ' Removing old backup and state files makes the backup count start at 0.
        For Each old In Directory.GetFiles(".", "Backup_*.txt").Concat(Directory.GetFiles(".", "State_*.txt"))
            File.Delete(old)
        Next
        Dim sys = NewSystem()
        Dim carFloors = Floors(sys), st = States(sys)
        sys.MoveElevator(2, 6)
        st(3) = "OFFLINE"
        ' Loading a missing state file leaves car 2 at floor 6.
        sys.LoadState("State_missing.txt")
        Assert.Equal(6, carFloors(1))
        Assert.Equal(0, sys.CountBackups())
        sys.BackupState()
        sys.GenerateBackupReport()
        Assert.Equal(1, sys.CountBackups())
        Assert.Contains("Total Backups: 1", File.ReadAllText(Today("Backup_Report")))
        sys.MoveElevator(2, 1)
        st(3) = "IDLE"
        ' The restore brings back floor 6 for car 2 and OFFLINE for car 3 from the backup.
        sys.RestoreLatestBackup()
        Assert.Equal(6, carFloors(1))
        Assert.Equal("OFFLINE", st(3))
        Assert.Equal(1.0, sys.CalculateRecoverySuccessRate())
        sys.GenerateRecoveryReport()
        Assert.Contains("Backup_2", File.ReadAllLines(Today("Recovery_Report")).Last())
    End Sub

    <Fact>
    Public Sub Feedback_IsLoggedAndCounted()
        ' Deleting the logs first makes the counts below come only from this test.
        Delete("Feedback_Log.txt", "System_Log.txt", "Integration_Sync.txt", Today("Logging_Report"), Today("Integration_Report"))
        Dim sys = NewSystem()
        sys.RecordFeedback("Lift is fine")
        ' Feedback with no complaint leaves the timing alone, while "Lift is SLOW" raises it to at
        ' least 2 s a floor.
        Assert.Equal(0.0001, Par(sys).SecondsPerFloor)
        sys.RecordFeedback("Lift is SLOW")
        Assert.True(Par(sys).SecondsPerFloor >= 2)
        sys.RecordFeedback("long wait")
        ' The second and third entries are the two complaints counted.
        Assert.Equal("Feedback Analysis: 2 complaints about wait times", sys.AnalyzeFeedback())
        sys.LogSystemStatus()
        sys.LogSystemStatus()
        sys.GenerateLoggingReport()
        ' Two status logs give two entries.
        Assert.Contains("Log Entries: 2", File.ReadAllText(Today("Logging_Report")))
        ' Each sync is one dated line, so ValidateIntegration validates the one just written.
        Dim printed As New StringWriter(), console = System.Console.Out
        ' Console output is captured so the validation message can be found.
        System.Console.SetOut(printed)
        sys.SynchronizeIntegration()
        sys.SynchronizeIntegration()
        System.Console.SetOut(console)
        Assert.Contains("Integration validated", printed.ToString())
        ' Two synchronizations, each validated, give a success rate of 1.
        Assert.Equal(1.0, sys.CalculateIntegrationSuccessRate())
        sys.GenerateIntegrationReport()
        Assert.Contains("Sync Entries: 2", File.ReadAllText(Today("Integration_Report")))
    End Sub

    <Fact>
    Public Sub Monitoring_FindsAnomaliesTrimsTheHistoryAndLoops()
        Delete(Today("Anomaly_Report"))
        Dim sys = NewSystem()
        Dim flows = History(sys), now = DateTime.Now
        For index = 1 To 99
            flows.Add(now.AddMinutes(-index), 10)
        Next
        flows.Add(now.AddMinutes(-100), 100)
        ' One reading of 100 among 100 readings gives 1 / 100 = 0.01.
        Assert.Equal(0.01, sys.CalculateAnomalyFrequency())
        sys.GenerateAnomalyReport()
        Assert.Contains(": 100 passengers", File.ReadAllText(Today("Anomaly_Report")))
        ' One loop at a time: RunMonitoringLoop reads the history that RunFlowRecorder adds to.
        Start(AddressOf sys.RunFlowRecorder)
        ' The recorder adds one reading, which makes 101.
        Assert.True(Until(Function() flows.Count = 101))
        Dim monitoring = Start(AddressOf sys.RunMonitoringLoop)
        ' Waits until the monitoring thread is sleeping or blocked before the history is changed
        ' under it.
        Assert.True(Until(Function() (monitoring.ThreadState And Threading.ThreadState.WaitSleepJoin) <> 0))
        For index = 1 To 5000
            flows.Add(now.AddDays(-index), 1)
        Next
        sys.TrimFlowHistory()
        ' There are 5101 readings, and those 4001 to 5000 days back are expected to go, leaving
        ' 4000 + 101 = 4101.
        Assert.Equal(4101, flows.Count)
        Assert.False(flows.ContainsKey(now.AddDays(-4001)))
    End Sub

End Class
