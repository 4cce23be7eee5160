''' <summary>
''' Tests ElevatorMonitor through the instance that an ElevatorTrafficSystem keeps in its private
''' monitor field. The monitor therefore reads the same car floors, car states and timing that the
''' test edits through the system test's helpers. Car states are keyed 1 to 4, while car floors are
''' a zero-based list, so States(sys)(1) and Floors(sys)(0) describe the same car. Reports go to
''' dated files in the working directory, and these are deleted first so each test reads its own
''' output.
''' </summary>
Public Class ElevatorMonitorTests

    Private Shared Function Monitor(sys As ElevatorTrafficSystem) As ElevatorMonitor
        Return ElevatorTrafficSystemTests.Field(sys, "monitor")
    End Function

    <Fact>
    Public Sub Alerts_CountAndReportTheCarsInCriticalStates()
        ElevatorTrafficSystemTests.Delete(ElevatorTrafficSystemTests.Today("Alert_Report"))
        Dim sys = ElevatorTrafficSystemTests.NewSystem(), elevatorMonitor = Monitor(sys)
        sys.GenerateFlowHistory()
        ' A generated history on its own raises no alerts.
        Assert.Equal(0.0, elevatorMonitor.GetAlertFrequency())
        sys.TriggerEmergency(2)
        ElevatorTrafficSystemTests.States(sys)(4) = "OVERLOADED"
        elevatorMonitor.CheckForAlerts()
        ' Two of the four cars are in alert states (2 in EMERGENCY, 4 OVERLOADED), which gives 2 /
        ' 4 = 0.5.
        Assert.Equal(0.5, elevatorMonitor.GetAlertFrequency())
        Assert.Contains("Alert Frequency: 0.5000", sys.GetMonitoringSummary())
        elevatorMonitor.GenerateAlertReport()
        Dim report = File.ReadAllText(ElevatorTrafficSystemTests.Today("Alert_Report"))
        Assert.Contains("Elevator 2: Alert", report)
        Assert.Contains("Elevator 4: Alert", report)
        ' Car 1, left in its normal state, is not in the report.
        Assert.DoesNotContain("Elevator 1:", report)
    End Sub

    <Fact>
    Public Sub Dispatch_MovesOnlyTheIdleCarsThroughTheSystem()
        Dim sys = ElevatorTrafficSystemTests.NewSystem(), elevatorMonitor = Monitor(sys)
        Dim carFloors = ElevatorTrafficSystemTests.Floors(sys), st = ElevatorTrafficSystemTests.States(sys)
        ' Car 1 (index 0), at floor 5 and in EMERGENCY, must not be moved by either dispatch.
        carFloors(0) = 5
        st(1) = "EMERGENCY"
        For index = 1 To 20
            elevatorMonitor.DispatchIdleElevators()
            ' DispatchIdleElevators is expected to place idle cars only on floors 1, 10 or 20.
            Assert.All(carFloors.Skip(1), Sub(value) Assert.Contains(value, {1, 10, 20}))
        Next
        Dim reached As New HashSet(Of Integer)
        For index = 1 To 20
            elevatorMonitor.DistributeIdleElevators()
            reached.UnionWith(carFloors.Skip(1))
        Next
        ' Over 20 passes, DistributeIdleElevators is expected to reach every one of floors 1, 10,
        ' 20, 30 and 40, including at least one floor above 20.
        Assert.Subset(New HashSet(Of Integer) From {1, 10, 20, 30, 40}, reached)
        Assert.True(reached.Max() > 20)
        Assert.Equal(5, carFloors(0))
        Assert.Equal("EMERGENCY", st(1))
        Assert.All(st.Values.Skip(1), Sub(value) Assert.Equal("IDLE", value))
    End Sub

    <Fact>
    Public Sub ResponseTimes_FollowTheSystemsTimingAndFloors()
        ElevatorTrafficSystemTests.Delete(ElevatorTrafficSystemTests.Today("Emergency_Response_Report"), ElevatorTrafficSystemTests.Today("Prioritization_Report"))
        Dim sys = ElevatorTrafficSystemTests.NewSystem(), elevatorMonitor = Monitor(sys)
        ElevatorTrafficSystemTests.Par(sys).SecondsPerFloor = 2
        ElevatorTrafficSystemTests.Floors(sys)(1) = 7
        ' The expected values fit (floor − 1) × seconds per floor, averaged over the cars: cars at
        ' 1, 7, 1 and 1 give (0 + 12 + 0 + 0) / 4 = 3.0.
        Assert.Equal(3.0, elevatorMonitor.GetAverageResponseTime())
        Assert.Equal(0.75, elevatorMonitor.GetPrioritizationEfficiency())
        ' The seconds per floor AdjustSpeedForLoad sets (3 for an empty flow) are the monitor's.
        For index = 1 To 10
            ElevatorTrafficSystemTests.History(sys).Add(DateTime.Now.AddMinutes(-index), 0)
        Next
        sys.AdjustSpeedForLoad()
        ' The same floors at 3 s a floor give (0 + 18 + 0 + 0) / 4 = 4.5.
        Assert.Equal(4.5, elevatorMonitor.GetAverageResponseTime())
        ' So are the positions LoadState reads.
        File.WriteAllText("Monitor_State.txt", "Elevator Positions: 10,20,30,40" & vbCrLf & "Elevator Status: IDLE,IDLE,IDLE,IDLE")
        sys.LoadState("Monitor_State.txt")
        ' Cars at floors 10, 20, 30 and 40 raise the prioritization efficiency from 0.75 to 1.0.
        Assert.Equal(1.0, elevatorMonitor.GetPrioritizationEfficiency())
        elevatorMonitor.GenerateEmergencyResponseReport()
        elevatorMonitor.GeneratePrioritizationReport()
        ' Car 4 at floor 40 with 3 s a floor gives (40 − 1) × 3 = 117.
        Assert.Contains("Elevator 4: Response Time 117.00 seconds", File.ReadAllText(ElevatorTrafficSystemTests.Today("Emergency_Response_Report")))
        Assert.Contains("Elevator 4: Position 40", File.ReadAllText(ElevatorTrafficSystemTests.Today("Prioritization_Report")))
    End Sub

End Class
