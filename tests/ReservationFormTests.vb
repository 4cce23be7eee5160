''' <summary>
''' Exercises ReservationForm through xUnit facts, each of which builds its own form with Start, so
''' no state carries over from one fact to the next. A fact books reservations and then checks
''' status, times, elevators, reports and the files the form writes to the working directory. Facts
''' that read those files delete them first, so file asserts see only this run's output. Asserts use
''' literal reservation ids because the first accepted booking on a fresh form is expected to get
''' 1000 and the next 1001. Dates come from Date.Today and Date.Now, so the expected values hold
''' whichever day the facts run.
''' </summary>
Public Class ReservationFormTests

    ' Generated slots are today's (07:00-10:45, 17:00-20:45); noon tomorrow lies outside them
    ' and inside the seven days moves accept.
    Private ReadOnly eight As Date = Date.Today.AddHours(8)
    ''' <summary>
    ''' xUnit creates a new class instance for each fact, so both fields are computed again on every
    ''' run and stay relative to that day.
    ''' </summary>
    Private ReadOnly noon As Date = Date.Today.AddDays(1).AddHours(12)

    ''' <summary>
    ''' InitializeSystem has to run before Login, and the form comes back signed in as admin,
    ''' because booking is refused without a login.
    ''' </summary>
    Private Shared Function Start() As ReservationForm
        Dim form As New ReservationForm()
        form.InitializeSystem()
        ' The result is ignored here; InitialiseAndConfigure checks the same login explicitly.
        form.Login("admin", "<ADMIN_PASSWORD>")
        Return form
    End Function

    <Fact>
    Public Sub InitialiseAndConfigure()
        Dim form = Start()
        Assert.True(form.Login("admin", "<ADMIN_PASSWORD>"))
        Assert.False(form.Login("admin", "wrong"))
        ' ChangePassword changes a known user's password and gives an unknown user none.
        form.ChangePassword("user1", "new secret")
        form.ChangePassword("zed", "x")
        Assert.True(form.Login("user1", "new secret"))
        Assert.False(form.Login("user1", "<USER1_PASSWORD>"))
        ' The failed login confirms that changing an unknown user's password created no account.
        Assert.False(form.Login("zed", "x"))
        ' A fresh system has four elevators numbered from 1, all in service.
        Assert.Equal({1, 2, 3, 4}, form.GetInServiceElevators())
        Assert.Contains("Max Elevators: 4", form.GetConfigurationReport())

        ' Raising the count adds elevators 5 and 6 to the in-service list.
        form.SetElevatorCount(6)
        Assert.Equal({1, 2, 3, 4, 5, 6}, form.GetInServiceElevators())
        ' Reconfigure sets the elevators anew; emergency mode refuses bookings.
        form.Reconfigure(2, True)
        Assert.Equal({1, 2}, form.GetInServiceElevators())
        Assert.Contains("Emergency Mode: Active", form.GetConfigurationReport())
        ' -1 is the refusal code in emergency mode. A taken slot gives -2 instead, as
        ' SlotsAndElevators shows.
        Assert.Equal(-1, form.BookReservation("ann", 1, noon, 1, 5))

        form.ResetSystem()
        Assert.Equal({1, 2, 3, 4}, form.GetInServiceElevators())
        ' 32 is two windows of sixteen quarter-hour starts each: 07:00 through 10:45, and 17:00
        ' through 20:45.
        Assert.Equal(32, form.GetFreeSlotTimes(1, Date.Today).Count)
        Assert.Contains("Emergency Mode: Inactive", form.GetConfigurationReport())
        ' The reset signs the user out, and booking needs a login.
        Assert.Equal(-1, form.BookReservation("ann", 1, noon, 1, 5))
        form.Login("manager", "<MANAGER_PASSWORD>")
        ' The refused bookings above took no id, so the first accepted booking is 1000.
        Assert.Equal(1000, form.BookReservation("ann", 1, noon, 1, 5))
    End Sub

    <Fact>
    Public Sub BookCancelMoveAndChange()
        Dim form = Start()
        ' Ann takes elevator 1 at noon tomorrow, going from floor 2 to floor 9.
        Dim id = form.BookReservation("ann", 1, noon, 2, 9)
        Assert.Equal(1001, form.BookReservation("bob", 2, noon, 3, 5))
        Assert.Contains("Elevator: 1, Time: ", form.GetReservationDetails(id))
        Assert.Contains("From: 2, To: 9, Status: Confirmed", form.GetReservationDetails(id))

        ' Bob holds elevator 2 at noon, so ann cannot move there; she can move in time.
        form.MoveToElevator(id, 2)
        ' The move is refused without an exception, so the test can only check the elevator it
        ' leaves unchanged.
        Assert.Equal(1, form.GetReservationElevator(id))
        Assert.True(form.TryRescheduleReservation(id, noon.AddHours(1)))
        ' TryRescheduleReservation has already moved the booking to 13:00. Reading back 14:00
        ' shows the second move also took effect.
        form.RescheduleReservation(id, noon.AddHours(2))
        Assert.Equal(noon.AddHours(2), form.GetReservationTime(id))
        ' Nothing is booked on elevator 3 at 14:00, so this move succeeds.
        form.MoveToElevator(id, 3)
        Assert.Equal(3, form.GetReservationElevator(id))

        form.SetReservationFloors(id, 4, 40)
        form.SetReservationFloors(id, 0, 40)
        ' Origin 0 is refused, so floor 4 from the previous call remains.
        Assert.Equal(4, form.GetReservationOrigin(id))
        form.SetReservationUser(id, "bea")
        Assert.Equal("bea", form.GetReservationUser(id))
        form.SetReservationPriority(id, 4)
        Assert.Equal(4, form.GetReservationPriority(id))

        Assert.True(form.CancelReservation(1001))
        Assert.Equal("Cancelled", form.GetReservationStatus(1001))
        ' An unknown id makes CancelReservation return False rather than throw.
        Assert.False(form.CancelReservation(42))
    End Sub

    <Fact>
    Public Sub RescheduleMovesOnlyUpcomingConfirmedReservations()
        Dim form = Start()
        ' Midnight tomorrow lies within the next day OptimizeReservationTimes looks through.
        Dim night = Date.Today.AddDays(1)
        ' Ann and cy share elevator 1 at midnight. Di has elevator 3 to herself. Bob's booking on
        ' elevator 2 is cancelled before optimising.
        Dim moved = form.BookReservation("ann", 1, night, 2, 9)
        Dim kept = form.BookReservation("cy", 1, night, 2, 9)
        Dim lone = form.BookReservation("di", 3, night, 2, 9)
        Dim cancelled = form.BookReservation("bob", 2, night, 2, 9)
        form.CancelReservation(cancelled)
        ' Of two on one slot, the first goes to the next free quarter hour; free slots stay.
        form.OptimizeReservationTimes()
        ' Ann, the first booked of the pair, moves by one quarter hour to 00:15.
        Assert.Equal(night.AddMinutes(15), form.GetReservationTime(moved))
        Assert.Equal(night, form.GetReservationTime(kept))
        Assert.Equal(night, form.GetReservationTime(lone))
        ' The cancelled booking keeps its time even though it sits on a slot.
        Assert.Equal(night, form.GetReservationTime(cancelled))
    End Sub

    <Fact>
    Public Sub SlotsAndElevators()
        Dim form = Start()
        ' 08:00 falls in the morning window; noon falls in neither window, yet bookings at noon
        ' are still accepted elsewhere.
        Assert.True(form.IsWithinSlot(eight))
        Assert.False(form.IsWithinSlot(noon))

        Dim id = form.BookReservation("ann", 2, eight, 1, 6)
        Assert.True(form.IsSlotTaken(2, eight))
        Assert.False(form.IsElevatorFreeAt(2, eight))
        Assert.False(form.AreElevatorReservationSlotsFree(2))
        ' -2 is the code for a booking on a slot that is already held.
        Assert.Equal(-2, form.BookReservation("bob", 2, eight, 1, 3))
        ' The test expects elevator 1's free count to drop from 32 to 31 after the 08:00 booking
        ' on elevator 2.
        Assert.Equal(31, form.GetFreeSlotTimes(1, Date.Today).Count)
        ' The booking leaves the elevator at its destination floor.
        Assert.Equal(6, form.GetElevatorFloor(2))
        form.CancelReservation(id)
        ' Cancelling the reservation also frees its slot.
        Assert.False(form.IsSlotTaken(2, eight))
        Assert.True(form.AreElevatorReservationSlotsFree(2))

        ' ReserveSlot and ReleaseSlot change the slot table directly, without creating a
        ' reservation.
        form.ReserveSlot(3, eight)
        Assert.True(form.IsSlotTaken(3, eight))
        form.ReleaseSlot(3, eight)
        Assert.False(form.IsSlotTaken(3, eight))

        Assert.False(form.AnyUnderMaintenance())
        form.SetElevatorMaintenance(4, True)
        Assert.False(form.IsInService(4))
        Assert.Equal({1, 2, 3}, form.GetInServiceElevators())
        Assert.True(form.AnyUnderMaintenance())
        ' Available: not under maintenance and no emergency.
        Assert.True(form.IsElevatorAvailable(1))
        Assert.False(form.IsElevatorAvailable(4))
        ' SetUnderMaintenance is used to reverse SetElevatorMaintenance, so the two are expected
        ' to set the same flag.
        form.SetUnderMaintenance(4, False)
        form.SetAllUnderMaintenance(True)
        Assert.Empty(form.GetInServiceElevators())
        form.SetAllUnderMaintenance(False)
        ' The floor and the maintenance flag are set together, and the status text echoes both.
        form.SetElevatorState(3, 7, True)
        Assert.Equal("Elevator 3: Floor 7, Maintenance: Yes", form.GetMaintenanceStatus(3))
        ' Elevator 4 is back in service and reports floor 1, which is the starting floor for an
        ' elevator no booking has moved.
        Assert.Contains("Elevator 4: Floor 1, Maintenance: No", form.GetElevatorStatusReport())
    End Sub

    <Fact>
    Public Sub MaintenanceRecords()
        ' The log is deleted so that the diagnostics line checked below comes from this run.
        File.Delete("system_log.txt")
        Dim form = Start()
        Dim id = form.BookReservation("ann", 1, noon, 2, 9)
        ' This record gets id 1000 and the next one 1001; the setters below address records by
        ' those ids.
        form.AddMaintenanceRecord(1, Date.Now.AddDays(-40), "Malfunction", "Tech A")
        form.AddMaintenanceRecord(2, Date.Now.AddDays(-2), "Check", "Tech B")
        ' A Malfunction record takes elevator 1 out of service.
        Assert.False(form.IsInService(1))
        Assert.Contains("Malfunction by Tech A", form.GetMaintenanceReport())
        Assert.Contains("Description: Malfunction", form.GetElevatorMaintenanceReport(1))
        Assert.True(form.HasMalfunction())
        ' Elevator 1's last record is 40 days old and elevator 2's is 2 days old, so only elevator
        ' 1 needs maintenance.
        Assert.True(form.NeedsMaintenance(1))
        Assert.False(form.NeedsMaintenance(2))

        form.SetMaintenanceDescription(1001, "Door fixed")
        form.SetMaintenanceNotes(1000, "Motor")
        Assert.Contains("Description: Door fixed", form.GetMaintenanceLogReport())
        ' After the two edits, no record is reported as a malfunction.
        Assert.False(form.HasMalfunction())
        Dim serviced = Date.Now.AddDays(-1)
        form.SetMaintenanceDate(1001, serviced)
        Assert.Equal(serviced, form.GetLastMaintenanceDate(2))

        ' Only the 40-day-old record of elevator 1 is older than 30 days. One record remains, and
        ' elevator 1 falls back to Date.MinValue.
        form.PurgeOldMaintenanceRecords(30)
        Assert.Equal(1, form.GetMaintenanceCount())
        Assert.Equal(Date.MinValue, form.GetLastMaintenanceDate(1))
        form.RunDiagnostics()
        ' No backup has been made on this form, so diagnostics reports one as overdue.
        Assert.Contains("Diagnostics: Backup overdue", File.ReadAllText("system_log.txt"))

        ' Elevator 1 is under maintenance, so its reservation goes to the first free elevator.
        form.UpdateReservationsForElevator(1)
        Assert.Equal(3, form.GetReservationElevator(id))
    End Sub

    <Fact>
    Public Sub AccessLevels()
        Dim form = Start()
        form.SetAccessLevel("ann", 3)
        form.SetAccessLevel("bob", 0)
        ' Setting a level again overwrites it. The count report later shows two users, not three.
        form.SetAccessLevel("ann", 2)
        Assert.Equal(2, form.GetAccessLevel("ann"))
        ' An unknown user reads as level 0 instead of raising an error.
        Assert.Equal(0, form.GetAccessLevel("zed"))
        Assert.True(form.HasAccess("ann"))
        ' Level 0 counts as having no access.
        Assert.False(form.HasAccess("bob"))
        Assert.Equal("User ann: Access Level 2", form.GetAccessLevelText("ann"))
        Assert.Equal("User not found", form.GetAccessLevelText("zed"))
        Assert.Contains("User: bob, Access Level: 0", form.GetUserAccessReport())
        Assert.Contains("Total Users: 2", form.GetAccessCountReport())

        Dim id = form.BookReservation("ann", 1, noon, 2, 9)
        form.BookReservation("bob", 2, noon, 2, 9)
        Assert.True(form.IsUnderBookingLimit("ann"))
        ' The new level is copied onto the priority of each of ann's reservations, so reservation
        ' 1000 reads 4.
        form.SetUserAccessLevelAndPriorities("ann", 4)
        Assert.Equal(4, form.GetAccessLevel("ann"))
        Assert.Equal(4, form.GetReservationPriority(id))
        Assert.Contains("Reservation 1000: Access Level 4", form.GetUserReservationAccessReport("ann"))
        ' Bob's report leaves out his own reservation 1001.
        Assert.DoesNotContain("Reservation 1001", form.GetUserReservationAccessReport("bob"))

        ' HasReservationWithPriority matches the user's level (Priority), not the destination floor (9).
        Assert.True(form.HasReservationWithPriority(1, noon, 4))
        Assert.False(form.HasReservationWithPriority(1, noon, 9))
        ' IsReservationRequestValid refuses a user below the required level.
        Assert.False(form.IsReservationRequestValid("1000", 1, noon, 1, 5))
        Assert.True(form.IsReservationRequestValid("1000", 1, noon, 60, 5))
    End Sub

    <Fact>
    Public Sub OnlineAndEmergency()
        Dim form = Start()
        Dim id = form.BookReservation("ann", 1, noon, 2, 9)
        ' A freshly started system has an empty error log and needs no attention.
        Assert.Empty(form.GetErrorLog())
        Assert.False(form.NeedsAttention())

        form.SetOnline(False)
        ' Going offline logs exactly one error, flags attention, cancels the confirmed booking and
        ' refuses new ones.
        Assert.Equal({"System is offline"}, form.GetErrorLog())
        Assert.Equal(1, form.GetErrorCount())
        Assert.True(form.NeedsAttention())
        Assert.Equal("Cancelled", form.GetReservationStatus(id))
        Assert.Equal(-1, form.BookReservation("ann", 1, noon, 2, 9))
        form.SetOnline(True)

        id = form.BookReservation("ann", 1, noon, 2, 9)
        form.SwitchEmergencyMode(True)
        Assert.Equal("Cancelled", form.GetReservationStatus(id))
        Assert.Contains("Emergency mode active", form.GetErrorLog())
        form.SetEmergencyMode(False)
        ' Turning emergency mode off clears the error log.
        Assert.Empty(form.GetErrorLog())

        id = form.BookReservation("ann", 1, noon, 2, 9)
        form.DeclareEmergency(3, "Fire")
        ' The emergency names elevator 3, yet ann's booking on elevator 1 is cancelled too.
        ' Elevator 3 leaves service, a maintenance record holds the description, and emergency
        ' mode turns on.
        Assert.Equal("Cancelled", form.GetReservationStatus(id))
        Assert.False(form.IsInService(3))
        Assert.Contains("Description: Fire", form.GetElevatorMaintenanceReport(3))
        Assert.True(form.IsEmergencyMode())
    End Sub

    <Fact>
    Public Sub ReportsAndQueries()
        File.Delete("system_log.txt")
        File.Delete("status_report.txt")
        Dim form = Start()
        form.SetAccessLevel("ann", 1)
        ' Ann books elevator 1 at 12:00 and 14:00, and bob books elevator 2 at 13:00. All three
        ' count as active.
        form.BookReservation("ann", 1, noon, 2, 9)
        form.BookReservation("bob", 2, noon.AddHours(1), 2, 9)
        form.BookReservation("ann", 1, noon.AddHours(2), 3, 5)

        ' The period runs from midnight tomorrow to noon the day after, so it covers all three
        ' bookings.
        Assert.Contains("Reservation 1000: Elevator 1, From Floor 2 to 9", form.GetPeriodUsageReport(noon.Date, noon.AddDays(1)))
        Assert.Contains("Active Reservations: 3", form.GetStatusReport())
        Assert.Contains("Active Elevators: 4", form.GetSystemStatistics())
        Assert.DoesNotContain("Reservation 1001", form.GetUserActivityReport("ann"))
        Assert.Contains("Reservation 1001: From 2 to 9", form.GetElevatorUsageReport(2))
        Assert.StartsWith("Reservation Confirmed: ID 1001, Elevator 2, ", form.GetConfirmationMessage(1001))
        Assert.Equal("Elevator 1: 2 active reservations", form.GetReservationCountText(1))
        Assert.Contains("Reservations: 2", form.GetElevatorUsageStatistics(1))
        Assert.Contains("Elevator 4: ", form.GetSystemUsageReport())
        Assert.Contains("Current Status: Online", form.GetUptimeReport())
        ' Reservations 1000 and 1001 both go from floor 2 to floor 9, so that pair counts twice.
        Assert.Contains("Pattern 2-9: 2 occurrences", form.GetAnalyticsReport())
        Assert.Contains("Current Load: 7.50%", form.GetAnalyticsReport())
        ' Each entry joins the hour, the elevator and the destination floor, in booking order.
        Assert.Equal({"12:00_Elevator1_Floor9", "14:00_Elevator1_Floor5"}, form.GetUserSchedules()("ann"))
        ' Floors are counted by origin: 2, 2 and 3.
        Assert.Contains("Floor 2: 2 reservations", form.GetReservationFloorReport())
        Assert.Contains("Floor 3: 1 reservations", form.GetReservationFloorReport())
        ' The three bookings start from floors 2, 2 and 3, and the expected count is 2.
        Assert.Equal(2, form.CountReservationFromFloors())
        ' Both of ann's bookings use elevator 1, so one distinct elevator is counted.
        Assert.Equal(1, form.CountUserReservationElevators("ann"))

        form.LogMessage("report check")
        Assert.Contains("report check", form.GetActivityLog())
        form.SaveStatusReport()
        ' SaveStatusReport writes status_report.txt, which was deleted above, so the header comes
        ' from this call.
        Assert.Contains("System Status Report", File.ReadAllText("status_report.txt"))

        form.AddMaintenanceRecord(2, Date.Now, "Check", "Tech A")
        form.AddMaintenanceRecord(2, Date.Now, "Door", "Tech B")
        ' The trailing newline stops "Elevator 2: 2" from matching a longer count that only begins
        ' with 2.
        Assert.Contains("Elevator 2: 2" & Environment.NewLine, form.GetMaintenanceCountReport())
        Assert.Contains("Elevator 1: 0" & Environment.NewLine, form.GetMaintenanceCountReport())
    End Sub

    <Fact>
    Public Sub FiguresFollowTheReservations()
        Dim form = Start()
        Threading.Thread.Sleep(20)
        ' The 20 ms sleep gives a lower bound for uptime measured from Start.
        Assert.True(form.GetUptime() >= TimeSpan.FromMilliseconds(20))

        ' One booking in each of the last two hours: 1/4 per elevator, weighted 1.0 and 1.05.
        form.BookReservation("ann", 1, Date.Now.AddMinutes(-30), 1, 2)
        form.BookReservation("ann", 1, Date.Now.AddMinutes(-90), 1, 2)
        ' Worked out: 0.25 × 1.0 + 0.25 × 1.05 = 0.25 + 0.2625 = 0.5125, compared to six decimal
        ' places. Bookings in the past are accepted.
        Assert.Equal(0.5125, form.ForecastHourlyLoad(0), 6)

        ' Four bookings on one day are one day of four.
        Dim day = Date.Today.AddDays(3)
        ' Bookings at 08:00, 09:00, 10:00 and 11:00 on one date three days out.
        For hourOfDay = 8 To 11
            form.BookReservation("bob", 2, day.AddHours(hourOfDay), 1, 2)
        Next
        Assert.Equal(4, form.ForecastReservations(day.DayOfWeek))

        ' Half of di's bookings are cancelled, so the cancellation term (a third) drops by 0.5.
        form.BookReservation("cy", 3, noon, 1, 2)
        form.BookReservation("di", 3, noon, 1, 2)
        ' The inner call returns di's new id, which is cancelled straight away, leaving di one
        ' cancelled booking out of two.
        form.CancelReservation(form.BookReservation("di", 3, noon.AddHours(1), 1, 2))
        ' Cy has no cancellations. The expected difference is 0.5 × 1/3, about 0.166667, to six
        ' places.
        Assert.Equal(0.5 / 3, form.CalculateUserScore("cy") - form.CalculateUserScore("di"), 6)
    End Sub

    <Fact>
    Public Sub ConflictsNeedAnotherConfirmedReservation()
        Dim form = Start()
        Dim clash = form.BookReservation("ann", 2, noon, 1, 5)
        ' Ann and bob both take elevator 2 at noon. That is the only clash, because ann's elevator
        ' 1 booking and cy's 13:00 booking stand alone.
        Dim other = form.BookReservation("bob", 2, noon, 1, 5)
        Dim lone = form.BookReservation("ann", 1, noon, 1, 5)
        form.BookReservation("cy", 3, noon.AddHours(1), 1, 5)
        ' Each side of the clash is counted, so one clashing pair gives 2.
        Assert.Equal(2, form.GetTotalConflictCount())
        Assert.Equal({clash, other}, form.FindAllConflicts())
        Assert.Equal({clash}, form.FindConflictingReservations("ann"))
        ' Elevator 1 holds only the lone booking, so it has no conflict.
        Assert.False(form.HasConflicts(1))
        ' ScheduleReservations keeps a booking that no other booking clashes with where it is.
        Assert.Contains(lone, form.ScheduleReservations().Select(Function(r) r.Id))
        Assert.Equal(noon, form.GetReservationTime(lone))
    End Sub

    <Fact>
    Public Sub PrioritiesAndFreeSlots()
        Dim form = Start()
        form.SetAccessLevel("hi", 5)
        form.SetAccessLevel("mid", 3)
        form.SetAccessLevel("low", 1)
        Dim hi = form.BookReservation("hi", 1, noon, 1, 2)
        Dim mid = form.BookReservation("mid", 1, noon, 1, 2)
        Dim low = form.BookReservation("low", 1, noon, 1, 2)
        ' Levels 5, 3 and 1 share one slot. Only the level-5 booking stays confirmed.
        form.EnforceHighPriorityBookings()
        Assert.Equal({"Confirmed", "Cancelled", "Cancelled"}, {form.GetReservationStatus(hi), form.GetReservationStatus(mid), form.GetReservationStatus(low)})

        ' A cancelled booking no longer sets the elevator's floor.
        form.CancelReservation(form.BookReservation("ann", 2, noon, 1, 6))
        form.BookReservation("bob", 2, noon, 1, 4)
        Assert.Equal(4, form.GetElevatorFloor(2))

        ' The next free slot after 07:45 skips the taken 08:00.
        form.BookReservation("cy", 3, eight, 1, 2)
        ' Searching elevator 3 from 07:45 skips cy's 08:00 and lands on 08:15.
        Assert.Equal(eight.AddMinutes(15), form.NextAvailableTimeSlot(eight.AddMinutes(-15), 3, 2))
    End Sub

    <Fact>
    Public Sub HigherPriorityWinsAConflict()
        File.Delete("notification_log.txt")
        File.Delete("satisfaction_log.txt")
        Dim form = Start()
        ' Ann keeps the default priority, while bob's priority is raised to 3 just below. That
        ' makes ann the one outranked.
        Dim low = form.BookReservation("ann", 4, noon, 1, 2)
        Dim high = form.BookReservation("bob", 4, noon, 1, 3)
        form.SetReservationPriority(high, 3)
        Assert.True(form.IsOutranked(low))
        Assert.False(form.IsOutranked(high))
        ' Both sides of the clash are listed for elevator 4, in booking order.
        Assert.Equal({low, high}, form.FindElevatorConflicts(4))
        Assert.Contains("Conflict found for Reservation ID: 1001", form.GetElevatorConflictReport(4))
        Assert.Equal({low}, form.FindConflictingReservations("ann"))
        Assert.Contains("Conflict found for Reservation ID: 1000", form.GetUserConflictReport("ann"))
        Assert.Equal({low, high}, form.FindAllConflicts())
        Assert.Contains("1001", form.GetConflictReport())

        form.EnforceHighPriorityBookings()
        Assert.Equal("Cancelled", form.GetReservationStatus(low))
        Assert.Equal("Confirmed", form.GetReservationStatus(high))
        ' The cancellation is also written to notification_log.txt, which was deleted above.
        Assert.Contains("Reservation 1000 cancelled due to higher priority booking", File.ReadAllText("notification_log.txt"))

        ' Below priority 3 EnforceHighPriorityBookings leaves a pair alone; the priority conflict check still settles it.
        Dim first = form.BookReservation("cy", 2, noon, 1, 2)
        Dim second = form.BookReservation("di", 2, noon, 1, 2)
        ' Only the second booking is raised, to 2. That is under 3, so EnforceHighPriorityBookings
        ' skips this pair.
        form.SetReservationPriority(second, 2)
        form.EnforceHighPriorityBookings()
        Assert.Equal("Confirmed", form.GetReservationStatus(first))
        form.CheckForAndHandlePriorityConflicts()
        ' The priority conflict check cancels the lower-priority first booking and keeps the
        ' second.
        Assert.Equal("Cancelled", form.GetReservationStatus(first))
        Assert.Equal("Confirmed", form.GetReservationStatus(second))

        form.EscalatePriority(high, "vip")
        Assert.Equal(5, form.GetReservationPriority(high))
        form.RecordFeedback(high, 2)
        form.RecordFeedback(high, 9)
        ' After scores of 2 and 9, the priority is expected to rise from 5 to 6.
        Assert.Equal(6, form.GetReservationPriority(high))
        form.RecordSatisfaction("bob", high)
        Assert.Contains("User bob satisfaction score for reservation 1001", File.ReadAllText("satisfaction_log.txt"))

        ' EnforceReservationRules cancels what lies beyond 30 days and caps priorities at twice the access level.
        Dim far = form.BookReservation("ann", 1, Date.Now.AddDays(40), 1, 2)
        ' Bob's access level was never set, so it reads 0 and his cap is 2 × 0 = 0. His priority
        ' of 6 exceeds it.
        Assert.True(form.HasPriorityAboveCap())
        form.EnforceReservationRules()
        Assert.Equal("Cancelled", form.GetReservationStatus(far))
        ' The cap brings bob's reservation down to 2 × 0 = 0.
        Assert.Equal(0, form.GetReservationPriority(high))
        Assert.False(form.HasPriorityAboveCap())

        ' Ten a day: eleven on eleven days all stay; eleven on one day lose the latest.
        For d = 1 To 11
            form.BookReservation("eve", 3, noon.AddDays(d), 1, 2)
            ' Eve books one noon a day for eleven days. Fay books eleven times on the same day, at
            ' noon plus 1 to 11 minutes.
            form.BookReservation("fay", 4, noon.AddMinutes(d), 1, 2)
        Next
        form.EnforceReservationRules()
        Assert.Equal(11, form.CountActiveReservations("eve"))
        Assert.Equal(10, form.CountActiveReservations("fay"))
        ' The test expects GetReservationsForUser to list fay's bookings in booking order, so Last
        ' is the noon+11 booking, the one cancelled.
        Assert.Equal("Cancelled", form.GetReservationStatus(form.GetReservationsForUser("fay").Last().Id))
    End Sub

    <Fact>
    Public Sub BackupsAndNotifications()
        File.Delete("reservation_backup.txt")
        File.Delete("notification_log.txt")
        File.Delete("audit_trail.txt")
        Dim form = Start()
        Dim kept = form.BookReservation("ann", 1, noon, 2, 9)
        Dim cancelled = form.BookReservation("bob", 2, noon, 3, 5)
        form.CancelReservation(cancelled)
        ' No backup exists yet, so the backup is not recent.
        Assert.False(form.IsBackupRecent())

        form.SaveBackup()
        Assert.True(form.IsBackupRecent())
        form.SetReservationStatus(kept, "Changed")
        ' Restoring from the saved lines undoes the status change and keeps the floors and the
        ' cancellation.
        form.RestoreBackup(File.ReadAllLines("reservation_backup.txt").ToList())
        Assert.Equal("Confirmed", form.GetReservationStatus(kept))
        Assert.Equal("Cancelled", form.GetReservationStatus(cancelled))
        Assert.Contains("From: 2, To: 9", form.GetReservationDetails(kept))

        File.Delete("reservation_backup.txt")
        form.PerformBackup()
        Assert.True(form.IsBackupCurrent())
        ' PerformBackup writes one line per reservation, including the cancelled one, so there are
        ' two lines.
        Assert.Equal(2, File.ReadAllLines("reservation_backup.txt").Length)
        form.SendNotification("ann", "emergency drill")
        Assert.Equal(3, form.GetReservationPriority(kept))
        Assert.Contains("Notification to ann: emergency drill", File.ReadAllText("notification_log.txt"))
        form.WriteAuditEntry("restore", "admin")
        Assert.Contains("Action: restore", File.ReadAllText("audit_trail.txt"))
    End Sub

    <Fact>
    Public Sub UserWithoutReservations()
        Dim form = Start()
        Dim evening = form.BookReservation("ann", 1, noon.AddHours(7), 2, 9)
        form.BookReservation("cy", 3, eight, 2, 9)
        ' Cy's reservation remains, but its slot is freed, so the slot table no longer shows 08:00
        ' as taken.
        form.ReleaseSlot(3, eight)
        ' Preferences from no reservations weigh nothing, so bob's suggestion keeps midday;
        ' ann's evening habit points her at 08:00, where cy is booked, so 08:15 scores best.
        Assert.Equal(Date.Today.AddHours(10), form.SuggestTimeSlot("bob", 1, 10))
        Assert.Equal(eight.AddMinutes(15), form.SuggestTimeSlot("ann", 1, 10))
        form.ApplyUserPreferences("bob")
        ' Applying preferences for bob, who has no bookings, is expected to leave ann's evening
        ' reservation at priority 2.
        Assert.Equal(2, form.GetReservationPriority(evening))
        Assert.Empty(form.FindConflictingReservations("bob"))
        Assert.True(form.IsUnderBookingLimit("bob"))
        ' Bob has no reservations, so the check holds with nothing to test.
        Assert.True(form.DoAllUserReservationsChangeFloor("bob"))
        ' Trim removes the trailing line break, leaving only the header for a user with no
        ' activity.
        Assert.Equal("Activity Report for User: bob", form.GetUserActivityReport("bob").Trim())
    End Sub

    <Fact>
    Public Sub EmptySystem()
        Dim form = Start()
        Assert.Empty(form.FindAllConflicts())
        Assert.Empty(form.GetActiveReservations())
        ' With no reservations, the all-elevators check passes with nothing to test.
        Assert.True(form.AreAllReservationElevatorsInService())
        Assert.True(form.AreElevatorReservationSlotsFree(1))
        Assert.Equal(0, form.CountReservationFromFloors())
        ' The floor is passed as the string "1", not as a number.
        Assert.Equal(0, form.CountReservationsAtFloor("1"))
        Assert.DoesNotContain("occurrences", form.GetAnalyticsReport())
        ' With no records, the report is just its header.
        Assert.Equal("Maintenance Report", form.GetMaintenanceReport().Trim())
        Assert.False(form.HasMalfunction())
        Assert.Equal(Date.MinValue, form.GetLastMaintenanceDate(1))
        ' All four elevators are ranked even though none has a maintenance record.
        Assert.Equal(4, form.RankElevatorsForMaintenance().Count)
    End Sub

End Class
