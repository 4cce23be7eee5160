''' <summary>
''' Exercises ElevatorController on the five reservations, two maintenance records and three access
''' levels that Make builds, checking its queries, reports, status changes and count logs. The
''' controller receives the reservation dictionary, the maintenance list and the emergency state at
''' construction, and it receives access levels afterwards. Several answers combine these: a
''' reservation passes only with an in-range route and a user level of 1, where level 0 or no level
''' fails, and an elevator is unavailable while its maintenance is due or an emergency is active.
''' One test appends to system_log.txt in the working directory, which other classes also write.
''' </summary>
Public Class ElevatorControllerTests

    ' Reservation 1: ann's active ride on elevator 1, which cy's 4 shares; 2: bob's pending ride
    ' with a floor out of range; 3: ann's completed past ride; 5: ann's lone ride on elevator 3.
    ' Elevator 1 ("A") is under due maintenance, 2 ("B") later.
    Private Shared Function Make(Optional emergency As ElevatorTrafficSystem.SharedState.EmergencyState = Nothing) As ElevatorController
        ' Set one day ahead, so reservations 1, 2, 4 and 5 lie in the future, while reservation 3
        ' (soon minus two days) lies one day in the past.
        Dim soon = DateTime.Now.AddDays(1)
        Dim list = {New Reservation With {.Id = 1, .ElevatorId = 1, .Time = soon, .FromFloor = 1, .ToFloor = 10, .UserName = "ann", .Status = "Confirmed"},
                    New Reservation With {.Id = 2, .ElevatorId = 2, .Time = soon, .FromFloor = 60, .ToFloor = 5, .UserName = "bob", .Status = "Pending"},
                    New Reservation With {.Id = 3, .ElevatorId = 1, .Time = soon.AddDays(-2), .FromFloor = 2, .ToFloor = 3, .UserName = "ann", .Status = "Completed"},
                    New Reservation With {.Id = 4, .ElevatorId = 1, .Time = soon, .FromFloor = 4, .ToFloor = 8, .UserName = "cy", .Status = "Confirmed"},
                    New Reservation With {.Id = 5, .ElevatorId = 3, .Time = soon, .FromFloor = 4, .ToFloor = 8, .UserName = "ann", .Status = "Confirmed"}}
        ' Keyed by Id. A's pending maintenance was scheduled two hours ago, which makes it due,
        ' while B's is tomorrow. A fresh EmergencyState is used when the caller passes none.
        Dim c = New ElevatorController(list.ToDictionary(Function(r) r.Id), New List(Of MaintenanceRecord) From {
            New MaintenanceRecord With {.ElevatorId = 1, .ElevatorName = "A", .Technician = "tom", .ScheduledDate = DateTime.Now.AddHours(-2), .Status = "Pending"},
            New MaintenanceRecord With {.ElevatorId = 2, .ElevatorName = "B", .Technician = "sue", .ScheduledDate = soon, .Status = "Pending"}},
            If(emergency, New ElevatorTrafficSystem.SharedState.EmergencyState))
        ' bob's level of 0 is what makes his reservation unauthorized, and root's 3 is the only
        ' administrator level.
        c.LoadAccessLevels(New Dictionary(Of String, Integer) From {{"ann", 1}, {"bob", 0}, {"root", 3}})
        Return c
    End Function

    <Fact>
    Public Sub ReservationQueriesAndReports()
        Dim c = Make()
        Assert.Equal(5, c.GetReservationCount())
        ' The system report includes completed reservation 3, while the per-elevator report below
        ' leaves it out.
        Assert.Contains("ID: 3, Elevator: 1", c.GetReservationReport())
        Dim report = c.GetElevatorReservationReport(1)
        Assert.True(report.Contains("ID: 1,") AndAlso Not report.Contains("ID: 3,"))
        Assert.True(c.HasReservationsForElevator(2) AndAlso Not c.HasReservationsForElevator(9))
        Assert.True(c.HasPendingReservations())
        Assert.True(c.UserHasActiveReservations("ann") AndAlso Not c.UserHasActiveReservations("bob"))
        ' Completed reservation 3 still counts as a ride to floor 3, and none of ann's rides ends
        ' at floor 5.
        Assert.True(c.HasReservationToFloor("ann", 3) AndAlso Not c.HasReservationToFloor("ann", 5))
        Assert.Equal(10, c.GetReservationDestination(1))
        ' Reservation 2 starts at floor 60, which is out of range, while 1 to 10 (and 1 to 50
        ' further down) are in range.
        Assert.True(c.IsReservationRouteValid(1) AndAlso Not c.IsReservationRouteValid(2))
        Assert.True(c.IsReservationAuthorized(1))
        ' Elevator 2's maintenance is tomorrow, while elevator 1's is already due.
        Assert.True(c.IsReservationElevatorOperational(2) AndAlso Not c.IsReservationElevatorOperational(1))
        ' Reservation 2 fails twice, on its route and on bob's level.
        Assert.False(c.AllReservationsValid())
        ' Only reservation 3 has the status Completed.
        Assert.False(c.AllReservationsComplete())
        report = c.GetConflictReport("ann")
        ' Reservation 1 clashes with cy's reservation 4 on elevator 1 at the same time.
        ' Reservation 3 is past, and reservation 5 is alone on elevator 3.
        Assert.True(report.Contains("Reservation ID: 1") AndAlso Not report.Contains("Reservation ID: 3") AndAlso Not report.Contains("Reservation ID: 5"))
    End Sub

    <Fact>
    Public Sub RulesForUnknownIdsAndLevels()
        Dim c = Make()
        ' Unknown ids give false and a destination of 0 instead of throwing.
        Assert.False(c.IsReservationElevatorOperational(99) OrElse c.IsReservationRouteValid(99) OrElse c.IsReservationAuthorized(99))
        Assert.Equal(0, c.GetReservationDestination(99))
        ' A past reservation is not active, so it never conflicts, even when confirmed.
        c.SetAllReservationStatuses("Confirmed")
        Assert.DoesNotContain("Reservation ID: 3", c.GetConflictReport("ann"))
        ' A route from floor 1 to 50 is valid, so only the user's level decides: none (0), 0, then 1.
        Dim d = New ElevatorController(New Dictionary(Of Integer, Reservation) From {{1, New Reservation With {.Id = 1, .FromFloor = 1, .ToFloor = 50, .UserName = "bob"}}}, New List(Of MaintenanceRecord), New ElevatorTrafficSystem.SharedState.EmergencyState)
        Assert.False(d.IsReservationAuthorized(1) OrElse d.AllReservationsValid())
        d.LoadAccessLevels(New Dictionary(Of String, Integer) From {{"bob", 0}})
        Assert.False(d.IsReservationAuthorized(1) OrElse d.AllReservationsValid())
        d.LoadAccessLevels(New Dictionary(Of String, Integer) From {{"bob", 1}})
        ' AllReservationsValid follows the single reservation's authorization at each step.
        Assert.True(d.IsReservationAuthorized(1) AndAlso d.AllReservationsValid())
    End Sub

    <Fact>
    Public Sub StatusChanges()
        Dim c = Make()
        ' Completing elevator 1's reservations removes ID 1 from its report, while reservations 2
        ' and 5 still keep the store from being all complete.
        c.SetElevatorReservationStatuses(1, "Completed")
        Assert.False(c.GetElevatorReservationReport(1).Contains("ID: 1,"))
        Assert.False(c.AllReservationsComplete())
        c.SetAllReservationStatuses("Completed")
        Assert.True(c.AllReservationsComplete())
    End Sub

    <Fact>
    Public Sub Maintenance()
        Dim c = Make()
        Assert.Equal("tom", c.GetMaintenanceTechnician(1))
        ' Only the dates are compared, because DateTime.Now is read here and in Make with
        ' different ticks.
        Assert.Equal(DateTime.Now.AddDays(1).Date, c.GetMaintenanceDate(2).Date)
        Assert.Equal(2, c.GetMaintenanceCount())
        Assert.True(c.HasMaintenanceRecords())
        Dim report = c.GetUserMaintenanceReport("tom")
        ' The technician report lists only tom's elevator A.
        Assert.True(report.Contains("Elevator A:") AndAlso Not report.Contains("Elevator B:"))
        ' The downtime comes from A's pending maintenance dated in the past, and marking it
        ' Completed both clears the downtime and frees elevator 1.
        Assert.True(c.HasDowntime())
        Assert.True(c.IsElevatorAvailable(2) AndAlso Not c.IsElevatorAvailable(1))
        c.UpdateMaintenanceStatus(1, "Completed")
        Assert.False(c.HasDowntime())
        Assert.True(c.IsElevatorAvailable(1))
    End Sub

    <Fact>
    Public Sub Access()
        Dim c = Make()
        Assert.Equal(3, c.GetAccessCount())
        Assert.Contains("User: root, Level: 3", c.GetAccessReport())
        ' root's level of 3 counts as an administrator.
        Assert.True(c.HasAdministrators())
        ' Loading replaces the levels, so root is gone.
        c.LoadAccessLevels(New Dictionary(Of String, Integer) From {{"ann", 2}})
        Assert.Equal(1, c.GetAccessCount())
        Assert.False(c.HasAdministrators())
    End Sub

    <Fact>
    Public Sub ErrorsEmergencyAndCountLogs()
        ' The same instance goes into the controller, so setting IsActive later changes the
        ' controller's reports without building a new controller.
        Dim emergency As New ElevatorTrafficSystem.SharedState.EmergencyState
        Dim c = Make(emergency)
        Assert.Contains("Total Errors: 0", c.GetErrorStatistics())
        Assert.Contains("Emergency Mode: Inactive", c.GetEmergencyReport())
        emergency.IsActive = True
        ' The error count follows the emergency flag at the time of the call: 0 while inactive, 1
        ' while active.
        Assert.Contains("Total Errors: 1", c.GetErrorStatistics())
        Assert.Contains("Error: Emergency mode active" & Environment.NewLine & "Emergency Mode: Active", c.GetEmergencyReport())
        ' An active emergency makes elevator 2 unavailable even though its maintenance is not due.
        Assert.False(c.IsElevatorAvailable(2))
        ' Other classes write the same log, so only what these calls append is read.
        Dim before = If(File.Exists("system_log.txt"), File.ReadAllText("system_log.txt").Length, 0)
        c.LogEmergencyCount()
        c.LogReservationCount()
        c.LogMaintenanceCount()
        c.LogAccessCount()
        ' Taking the substring from the earlier length keeps only the text that the four calls
        ' appended.
        Dim added = File.ReadAllText("system_log.txt").Substring(before)
        ' The expected counts follow Make: one active emergency, five reservations, two
        ' maintenance records and three access levels.
        For Each line In {"Emergency count updated: 1", "Reservation count updated: 5", "Maintenance count updated: 2", "Access count updated: 3"}
            Assert.Contains(line, added)
        Next
    End Sub

    <Fact>
    Public Sub EmptyStore()
        ' No access levels are loaded, and every collection starts empty.
        Dim c = New ElevatorController(New Dictionary(Of Integer, Reservation), New List(Of MaintenanceRecord), New ElevatorTrafficSystem.SharedState.EmergencyState)
        ' Over empty stores, the all-style checks are true and the has-style checks are false.
        Assert.True(c.AllReservationsValid())
        Assert.True(c.AllReservationsComplete())
        Assert.False(c.HasPendingReservations() OrElse c.HasMaintenanceRecords() OrElse c.HasDowntime() OrElse c.HasAdministrators())
        ' Missing records give an empty technician and DateTime.MinValue rather than an error.
        Assert.Equal("", c.GetMaintenanceTechnician(1))
        Assert.Equal(DateTime.MinValue, c.GetMaintenanceDate(1))
        ' With no reservations, the report is only its header line.
        Assert.Equal("System Reservation Report" & Environment.NewLine, c.GetReservationReport())
    End Sub

End Class
