Public Class ReservationFormTests

    ' Generated slots are today's (07:00-10:45, 17:00-20:45); noon tomorrow lies outside them
    ' and inside the seven days moves accept.
    Private ReadOnly eight As Date = Date.Today.AddHours(8)
    Private ReadOnly noon As Date = Date.Today.AddDays(1).AddHours(12)

    Private Shared Function Start() As ReservationForm
        Dim system As New ReservationForm()
        system.InitializeSystem()
        system.Login("admin", "<ADMIN_PASSWORD>")
        Return system
    End Function

    <Fact>
    Public Sub InitialiseAndConfigure()
        Dim s = Start()
        Assert.True(s.Login("admin", "<ADMIN_PASSWORD>"))
        Assert.False(s.Login("admin", "wrong"))
        ' ChangePassword changes a known user's password and gives an unknown user none.
        s.ChangePassword("user1", "new secret")
        s.ChangePassword("zed", "x")
        Assert.True(s.Login("user1", "new secret"))
        Assert.False(s.Login("user1", "<USER1_PASSWORD>"))
        Assert.False(s.Login("zed", "x"))
        Assert.Equal({1, 2, 3, 4}, s.GetInServiceElevators())
        Assert.Contains("Max Elevators: 4", s.GetConfigurationReport())

        s.SetElevatorCount(6)
        Assert.Equal({1, 2, 3, 4, 5, 6}, s.GetInServiceElevators())
        ' Reconfigure sets the elevators anew; emergency mode refuses bookings.
        s.Reconfigure(2, True)
        Assert.Equal({1, 2}, s.GetInServiceElevators())
        Assert.Contains("Emergency Mode: Active", s.GetConfigurationReport())
        Assert.Equal(-1, s.BookReservation("ann", 1, noon, 1, 5))

        s.ResetSystem()
        Assert.Equal({1, 2, 3, 4}, s.GetInServiceElevators())
        Assert.Equal(32, s.GetFreeSlotTimes(1, Date.Today).Count)
        Assert.Contains("Emergency Mode: Inactive", s.GetConfigurationReport())
        ' The reset signs the user out, and booking needs a login.
        Assert.Equal(-1, s.BookReservation("ann", 1, noon, 1, 5))
        s.Login("manager", "<MANAGER_PASSWORD>")
        Assert.Equal(1000, s.BookReservation("ann", 1, noon, 1, 5))
    End Sub

    <Fact>
    Public Sub BookCancelMoveAndChange()
        Dim s = Start()
        Dim id = s.BookReservation("ann", 1, noon, 2, 9)
        Assert.Equal(1001, s.BookReservation("bob", 2, noon, 3, 5))
        Assert.Contains("Elevator: 1, Time: ", s.GetReservationDetails(id))
        Assert.Contains("From: 2, To: 9, Status: Confirmed", s.GetReservationDetails(id))

        ' Bob holds elevator 2 at noon, so ann cannot move there; she can move in time.
        s.MoveToElevator(id, 2)
        Assert.Equal(1, s.GetReservationElevator(id))
        Assert.True(s.TryRescheduleReservation(id, noon.AddHours(1)))
        s.RescheduleReservation(id, noon.AddHours(2))
        Assert.Equal(noon.AddHours(2), s.GetReservationTime(id))
        s.MoveToElevator(id, 3)
        Assert.Equal(3, s.GetReservationElevator(id))

        s.SetReservationFloors(id, 4, 40)
        s.SetReservationFloors(id, 0, 40)
        Assert.Equal(4, s.GetReservationOrigin(id))
        s.SetReservationUser(id, "bea")
        Assert.Equal("bea", s.GetReservationUser(id))
        s.SetReservationPriority(id, 4)
        Assert.Equal(4, s.GetReservationPriority(id))

        Assert.True(s.CancelReservation(1001))
        Assert.Equal("Cancelled", s.GetReservationStatus(1001))
        Assert.False(s.CancelReservation(42))
    End Sub

    <Fact>
    Public Sub RescheduleMovesOnlyUpcomingConfirmedReservations()
        Dim s = Start()
        ' Midnight tomorrow lies within the next day OptimizeReservationTimes looks through.
        Dim night = Date.Today.AddDays(1)
        Dim moved = s.BookReservation("ann", 1, night, 2, 9)
        Dim kept = s.BookReservation("cy", 1, night, 2, 9)
        Dim lone = s.BookReservation("di", 3, night, 2, 9)
        Dim cancelled = s.BookReservation("bob", 2, night, 2, 9)
        s.CancelReservation(cancelled)
        ' Of two on one slot, the first goes to the next free quarter hour; free slots stay.
        s.OptimizeReservationTimes()
        Assert.Equal(night.AddMinutes(15), s.GetReservationTime(moved))
        Assert.Equal(night, s.GetReservationTime(kept))
        Assert.Equal(night, s.GetReservationTime(lone))
        Assert.Equal(night, s.GetReservationTime(cancelled))
    End Sub

    <Fact>
    Public Sub SlotsAndElevators()
        Dim s = Start()
        Assert.True(s.IsWithinSlot(eight))
        Assert.False(s.IsWithinSlot(noon))

        Dim id = s.BookReservation("ann", 2, eight, 1, 6)
        Assert.True(s.IsSlotTaken(2, eight))
        Assert.False(s.IsElevatorFreeAt(2, eight))
        Assert.False(s.AreElevatorReservationSlotsFree(2))
        Assert.Equal(-2, s.BookReservation("bob", 2, eight, 1, 3))
        Assert.Equal(31, s.GetFreeSlotTimes(1, Date.Today).Count)
        ' The booking leaves the elevator at its destination floor.
        Assert.Equal(6, s.GetElevatorFloor(2))
        s.CancelReservation(id)
        Assert.False(s.IsSlotTaken(2, eight))
        Assert.True(s.AreElevatorReservationSlotsFree(2))

        s.ReserveSlot(3, eight)
        Assert.True(s.IsSlotTaken(3, eight))
        s.ReleaseSlot(3, eight)
        Assert.False(s.IsSlotTaken(3, eight))

        Assert.False(s.AnyUnderMaintenance())
        s.SetElevatorMaintenance(4, True)
        Assert.False(s.IsInService(4))
        Assert.Equal({1, 2, 3}, s.GetInServiceElevators())
        Assert.True(s.AnyUnderMaintenance())
        ' Available: not under maintenance and no emergency.
        Assert.True(s.IsElevatorAvailable(1))
        Assert.False(s.IsElevatorAvailable(4))
        s.SetUnderMaintenance(4, False)
        s.SetAllUnderMaintenance(True)
        Assert.Empty(s.GetInServiceElevators())
        s.SetAllUnderMaintenance(False)
        s.SetElevatorState(3, 7, True)
        Assert.Equal("Elevator 3: Floor 7, Maintenance: Yes", s.GetMaintenanceStatus(3))
        Assert.Contains("Elevator 4: Floor 1, Maintenance: No", s.GetElevatorStatusReport())
    End Sub

    <Fact>
    Public Sub MaintenanceRecords()
        File.Delete("system_log.txt")
        Dim s = Start()
        Dim id = s.BookReservation("ann", 1, noon, 2, 9)
        s.AddMaintenanceRecord(1, Date.Now.AddDays(-40), "Malfunction", "Tech A")
        s.AddMaintenanceRecord(2, Date.Now.AddDays(-2), "Check", "Tech B")
        Assert.False(s.IsInService(1))
        Assert.Contains("Malfunction by Tech A", s.GetMaintenanceReport())
        Assert.Contains("Description: Malfunction", s.GetElevatorMaintenanceReport(1))
        Assert.True(s.HasMalfunction())
        Assert.True(s.NeedsMaintenance(1))
        Assert.False(s.NeedsMaintenance(2))

        s.SetMaintenanceDescription(1001, "Door fixed")
        s.SetMaintenanceNotes(1000, "Motor")
        Assert.Contains("Description: Door fixed", s.GetMaintenanceLogReport())
        Assert.False(s.HasMalfunction())
        Dim serviced = Date.Now.AddDays(-1)
        s.SetMaintenanceDate(1001, serviced)
        Assert.Equal(serviced, s.GetLastMaintenanceDate(2))

        s.PurgeOldMaintenanceRecords(30)
        Assert.Equal(1, s.GetMaintenanceCount())
        Assert.Equal(Date.MinValue, s.GetLastMaintenanceDate(1))
        s.RunDiagnostics()
        Assert.Contains("Diagnostics: Backup overdue", File.ReadAllText("system_log.txt"))

        ' Elevator 1 is under maintenance, so its reservation goes to the first free elevator.
        s.UpdateReservationsForElevator(1)
        Assert.Equal(3, s.GetReservationElevator(id))
    End Sub

    <Fact>
    Public Sub AccessLevels()
        Dim s = Start()
        s.SetAccessLevel("ann", 3)
        s.SetAccessLevel("bob", 0)
        s.SetAccessLevel("ann", 2)
        Assert.Equal(2, s.GetAccessLevel("ann"))
        Assert.Equal(0, s.GetAccessLevel("zed"))
        Assert.True(s.HasAccess("ann"))
        Assert.False(s.HasAccess("bob"))
        Assert.Equal("User ann: Access Level 2", s.GetAccessLevelText("ann"))
        Assert.Equal("User not found", s.GetAccessLevelText("zed"))
        Assert.Contains("User: bob, Access Level: 0", s.GetUserAccessReport())
        Assert.Contains("Total Users: 2", s.GetAccessCountReport())

        Dim id = s.BookReservation("ann", 1, noon, 2, 9)
        s.BookReservation("bob", 2, noon, 2, 9)
        Assert.True(s.IsUnderBookingLimit("ann"))
        s.SetUserAccessLevelAndPriorities("ann", 4)
        Assert.Equal(4, s.GetAccessLevel("ann"))
        Assert.Equal(4, s.GetReservationPriority(id))
        Assert.Contains("Reservation 1000: Access Level 4", s.GetUserReservationAccessReport("ann"))
        Assert.DoesNotContain("Reservation 1001", s.GetUserReservationAccessReport("bob"))

        ' HasReservationWithPriority matches the user's level (U), not the destination floor (9).
        Assert.True(s.HasReservationWithPriority(1, noon, 4))
        Assert.False(s.HasReservationWithPriority(1, noon, 9))
        ' IsReservationRequestValid refuses a user below the required level.
        Assert.False(s.IsReservationRequestValid("1000", 1, noon, 1, 5))
        Assert.True(s.IsReservationRequestValid("1000", 1, noon, 60, 5))
    End Sub

    <Fact>
    Public Sub OnlineAndEmergency()
        Dim s = Start()
        Dim id = s.BookReservation("ann", 1, noon, 2, 9)
        Assert.Empty(s.GetErrorLog())
        Assert.False(s.NeedsAttention())

        s.SetOnline(False)
        Assert.Equal({"System is offline"}, s.GetErrorLog())
        Assert.Equal(1, s.GetErrorCount())
        Assert.True(s.NeedsAttention())
        Assert.Equal("Cancelled", s.GetReservationStatus(id))
        Assert.Equal(-1, s.BookReservation("ann", 1, noon, 2, 9))
        s.SetOnline(True)

        id = s.BookReservation("ann", 1, noon, 2, 9)
        s.SwitchEmergencyMode(True)
        Assert.Equal("Cancelled", s.GetReservationStatus(id))
        Assert.Contains("Emergency mode active", s.GetErrorLog())
        s.SetEmergencyMode(False)
        Assert.Empty(s.GetErrorLog())

        id = s.BookReservation("ann", 1, noon, 2, 9)
        s.DeclareEmergency(3, "Fire")
        Assert.Equal("Cancelled", s.GetReservationStatus(id))
        Assert.False(s.IsInService(3))
        Assert.Contains("Description: Fire", s.GetElevatorMaintenanceReport(3))
        Assert.True(s.IsEmergencyMode())
    End Sub

    <Fact>
    Public Sub ReportsAndQueries()
        File.Delete("system_log.txt")
        File.Delete("status_report.txt")
        Dim s = Start()
        s.SetAccessLevel("ann", 1)
        s.BookReservation("ann", 1, noon, 2, 9)
        s.BookReservation("bob", 2, noon.AddHours(1), 2, 9)
        s.BookReservation("ann", 1, noon.AddHours(2), 3, 5)

        Assert.Contains("Reservation 1000: Elevator 1, From Floor 2 to 9", s.GetPeriodUsageReport(noon.Date, noon.AddDays(1)))
        Assert.Contains("Active Reservations: 3", s.GetStatusReport())
        Assert.Contains("Active Elevators: 4", s.GetSystemStatistics())
        Assert.DoesNotContain("Reservation 1001", s.GetUserActivityReport("ann"))
        Assert.Contains("Reservation 1001: From 2 to 9", s.GetElevatorUsageReport(2))
        Assert.StartsWith("Reservation Confirmed: ID 1001, Elevator 2, ", s.GetConfirmationMessage(1001))
        Assert.Equal("Elevator 1: 2 active reservations", s.GetReservationCountText(1))
        Assert.Contains("Reservations: 2", s.GetElevatorUsageStatistics(1))
        Assert.Contains("Elevator 4: ", s.GetSystemUsageReport())
        Assert.Contains("Current Status: Online", s.GetUptimeReport())
        Assert.Contains("Pattern 2-9: 2 occurrences", s.GetAnalyticsReport())
        Assert.Contains("Current Load: 7.50%", s.GetAnalyticsReport())
        Assert.Equal({"12:00_Elevator1_Floor9", "14:00_Elevator1_Floor5"}, s.GetUserSchedules()("ann"))
        Assert.Contains("Floor 2: 2 reservations", s.GetReservationFloorReport())
        Assert.Contains("Floor 3: 1 reservations", s.GetReservationFloorReport())
        Assert.Equal(2, s.CountReservationFromFloors())
        Assert.Equal(1, s.CountUserReservationElevators("ann"))

        s.LogMessage("report check")
        Assert.Contains("report check", s.GetActivityLog())
        s.SaveStatusReport()
        Assert.Contains("System Status Report", File.ReadAllText("status_report.txt"))

        s.AddMaintenanceRecord(2, Date.Now, "Check", "Tech A")
        s.AddMaintenanceRecord(2, Date.Now, "Door", "Tech B")
        Assert.Contains("Elevator 2: 2" & Environment.NewLine, s.GetMaintenanceCountReport())
        Assert.Contains("Elevator 1: 0" & Environment.NewLine, s.GetMaintenanceCountReport())
    End Sub

    <Fact>
    Public Sub FiguresFollowTheReservations()
        Dim s = Start()
        Threading.Thread.Sleep(20)
        Assert.True(s.GetUptime() >= TimeSpan.FromMilliseconds(20))

        ' One booking in each of the last two hours: 1/4 per elevator, weighted 1.0 and 1.05.
        s.BookReservation("ann", 1, Date.Now.AddMinutes(-30), 1, 2)
        s.BookReservation("ann", 1, Date.Now.AddMinutes(-90), 1, 2)
        Assert.Equal(0.5125, s.ForecastHourlyLoad(0), 6)

        ' Four bookings on one day are one day of four.
        Dim day = Date.Today.AddDays(3)
        For h = 8 To 11
            s.BookReservation("bob", 2, day.AddHours(h), 1, 2)
        Next
        Assert.Equal(4, s.ForecastReservations(day.DayOfWeek))

        ' Half of di's bookings are cancelled, so the cancellation term (a third) drops by 0.5.
        s.BookReservation("cy", 3, noon, 1, 2)
        s.BookReservation("di", 3, noon, 1, 2)
        s.CancelReservation(s.BookReservation("di", 3, noon.AddHours(1), 1, 2))
        Assert.Equal(0.5 / 3, s.CalculateUserScore("cy") - s.CalculateUserScore("di"), 6)
    End Sub

    <Fact>
    Public Sub ConflictsNeedAnotherConfirmedReservation()
        Dim s = Start()
        Dim clash = s.BookReservation("ann", 2, noon, 1, 5)
        Dim other = s.BookReservation("bob", 2, noon, 1, 5)
        Dim lone = s.BookReservation("ann", 1, noon, 1, 5)
        s.BookReservation("cy", 3, noon.AddHours(1), 1, 5)
        Assert.Equal(2, s.GetTotalConflictCount())
        Assert.Equal({clash, other}, s.FindAllConflicts())
        Assert.Equal({clash}, s.FindConflictingReservations("ann"))
        Assert.False(s.HasConflicts(1))
        ' ScheduleReservations keeps a booking that no other booking clashes with where it is.
        Assert.Contains(lone, s.ScheduleReservations().Select(Function(r) r.B))
        Assert.Equal(noon, s.GetReservationTime(lone))
    End Sub

    <Fact>
    Public Sub PrioritiesAndFreeSlots()
        Dim s = Start()
        s.SetAccessLevel("hi", 5)
        s.SetAccessLevel("mid", 3)
        s.SetAccessLevel("low", 1)
        Dim hi = s.BookReservation("hi", 1, noon, 1, 2)
        Dim mid = s.BookReservation("mid", 1, noon, 1, 2)
        Dim low = s.BookReservation("low", 1, noon, 1, 2)
        s.EnforceHighPriorityBookings()
        Assert.Equal({"Confirmed", "Cancelled", "Cancelled"}, {s.GetReservationStatus(hi), s.GetReservationStatus(mid), s.GetReservationStatus(low)})

        ' A cancelled booking no longer sets the elevator's floor.
        s.CancelReservation(s.BookReservation("ann", 2, noon, 1, 6))
        s.BookReservation("bob", 2, noon, 1, 4)
        Assert.Equal(4, s.GetElevatorFloor(2))

        ' The next free slot after 07:45 skips the taken 08:00.
        s.BookReservation("cy", 3, eight, 1, 2)
        Assert.Equal(eight.AddMinutes(15), s.NextAvailableTimeSlot(eight.AddMinutes(-15), 3, 2))
    End Sub

    <Fact>
    Public Sub HigherPriorityWinsAConflict()
        File.Delete("notification_log.txt")
        File.Delete("satisfaction_log.txt")
        Dim s = Start()
        Dim low = s.BookReservation("ann", 4, noon, 1, 2)
        Dim high = s.BookReservation("bob", 4, noon, 1, 3)
        s.SetReservationPriority(high, 3)
        Assert.True(s.IsOutranked(low))
        Assert.False(s.IsOutranked(high))
        Assert.Equal({low, high}, s.FindElevatorConflicts(4))
        Assert.Contains("Conflict found for Reservation ID: 1001", s.GetElevatorConflictReport(4))
        Assert.Equal({low}, s.FindConflictingReservations("ann"))
        Assert.Contains("Conflict found for Reservation ID: 1000", s.GetUserConflictReport("ann"))
        Assert.Equal({low, high}, s.FindAllConflicts())
        Assert.Contains("1001", s.GetConflictReport())

        s.EnforceHighPriorityBookings()
        Assert.Equal("Cancelled", s.GetReservationStatus(low))
        Assert.Equal("Confirmed", s.GetReservationStatus(high))
        Assert.Contains("Reservation 1000 cancelled due to higher priority booking", File.ReadAllText("notification_log.txt"))

        ' Below priority 3 EnforceHighPriorityBookings leaves a pair alone; the priority conflict check still settles it.
        Dim first = s.BookReservation("cy", 2, noon, 1, 2)
        Dim second = s.BookReservation("di", 2, noon, 1, 2)
        s.SetReservationPriority(second, 2)
        s.EnforceHighPriorityBookings()
        Assert.Equal("Confirmed", s.GetReservationStatus(first))
        s.CheckForAndHandlePriorityConflicts()
        Assert.Equal("Cancelled", s.GetReservationStatus(first))
        Assert.Equal("Confirmed", s.GetReservationStatus(second))

        s.EscalatePriority(high, "vip")
        Assert.Equal(5, s.GetReservationPriority(high))
        s.RecordFeedback(high, 2)
        s.RecordFeedback(high, 9)
        Assert.Equal(6, s.GetReservationPriority(high))
        s.RecordSatisfaction("bob", high)
        Assert.Contains("User bob satisfaction score for reservation 1001", File.ReadAllText("satisfaction_log.txt"))

        ' EnforceReservationRules cancels what lies beyond 30 days and caps priorities at twice the access level.
        Dim far = s.BookReservation("ann", 1, Date.Now.AddDays(40), 1, 2)
        Assert.True(s.HasPriorityAboveCap())
        s.EnforceReservationRules()
        Assert.Equal("Cancelled", s.GetReservationStatus(far))
        Assert.Equal(0, s.GetReservationPriority(high))
        Assert.False(s.HasPriorityAboveCap())

        ' Ten a day: eleven on eleven days all stay; eleven on one day lose the latest.
        For d = 1 To 11
            s.BookReservation("eve", 3, noon.AddDays(d), 1, 2)
            s.BookReservation("fay", 4, noon.AddMinutes(d), 1, 2)
        Next
        s.EnforceReservationRules()
        Assert.Equal(11, s.CountActiveReservations("eve"))
        Assert.Equal(10, s.CountActiveReservations("fay"))
        Assert.Equal("Cancelled", s.GetReservationStatus(s.GetReservationsForUser("fay").Last().B))
    End Sub

    <Fact>
    Public Sub BackupsAndNotifications()
        File.Delete("reservation_backup.txt")
        File.Delete("notification_log.txt")
        File.Delete("audit_trail.txt")
        Dim s = Start()
        Dim kept = s.BookReservation("ann", 1, noon, 2, 9)
        Dim cancelled = s.BookReservation("bob", 2, noon, 3, 5)
        s.CancelReservation(cancelled)
        Assert.False(s.IsBackupRecent())

        s.SaveBackup()
        Assert.True(s.IsBackupRecent())
        s.SetReservationStatus(kept, "Changed")
        s.RestoreBackup(File.ReadAllLines("reservation_backup.txt").ToList())
        Assert.Equal("Confirmed", s.GetReservationStatus(kept))
        Assert.Equal("Cancelled", s.GetReservationStatus(cancelled))
        Assert.Contains("From: 2, To: 9", s.GetReservationDetails(kept))

        File.Delete("reservation_backup.txt")
        s.PerformBackup()
        Assert.True(s.IsBackupCurrent())
        Assert.Equal(2, File.ReadAllLines("reservation_backup.txt").Length)
        s.SendNotification("ann", "emergency drill")
        Assert.Equal(3, s.GetReservationPriority(kept))
        Assert.Contains("Notification to ann: emergency drill", File.ReadAllText("notification_log.txt"))
        s.WriteAuditEntry("restore", "admin")
        Assert.Contains("Action: restore", File.ReadAllText("audit_trail.txt"))
    End Sub

    <Fact>
    Public Sub UserWithoutReservations()
        Dim s = Start()
        Dim evening = s.BookReservation("ann", 1, noon.AddHours(7), 2, 9)
        s.BookReservation("cy", 3, eight, 2, 9)
        s.ReleaseSlot(3, eight)
        ' Preferences from no reservations weigh nothing, so bob's suggestion keeps midday;
        ' ann's evening habit points her at 08:00, where cy is booked, so 08:15 scores best.
        Assert.Equal(Date.Today.AddHours(10), s.SuggestTimeSlot("bob", 1, 10))
        Assert.Equal(eight.AddMinutes(15), s.SuggestTimeSlot("ann", 1, 10))
        s.ApplyUserPreferences("bob")
        Assert.Equal(2, s.GetReservationPriority(evening))
        Assert.Empty(s.FindConflictingReservations("bob"))
        Assert.True(s.IsUnderBookingLimit("bob"))
        Assert.True(s.DoAllUserReservationsChangeFloor("bob"))
        Assert.Equal("Activity Report for User: bob", s.GetUserActivityReport("bob").Trim())
    End Sub

    <Fact>
    Public Sub EmptySystem()
        Dim s = Start()
        Assert.Empty(s.FindAllConflicts())
        Assert.Empty(s.GetActiveReservations())
        Assert.True(s.AreAllReservationElevatorsInService())
        Assert.True(s.AreElevatorReservationSlotsFree(1))
        Assert.Equal(0, s.CountReservationFromFloors())
        Assert.Equal(0, s.CountReservationsAtFloor("1"))
        Assert.DoesNotContain("occurrences", s.GetAnalyticsReport())
        Assert.Equal("Maintenance Report", s.GetMaintenanceReport().Trim())
        Assert.False(s.HasMalfunction())
        Assert.Equal(Date.MinValue, s.GetLastMaintenanceDate(1))
        Assert.Equal(4, s.RankElevatorsForMaintenance().Count)
    End Sub

End Class
