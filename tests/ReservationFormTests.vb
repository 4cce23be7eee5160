Public Class ReservationFormTests

    ' Generated slots are today's (07:00-10:45, 17:00-20:45); noon tomorrow lies outside them
    ' and inside the seven days moves accept.
    Private ReadOnly eight As Date = Date.Today.AddHours(8)
    Private ReadOnly noon As Date = Date.Today.AddDays(1).AddHours(12)

    Private Shared Function Start() As ReservationForm
        Dim system As New ReservationForm()
        system.InitializeClinic()
        system.Login("admin", "<ADMIN_PASSWORD>")
        Return system
    End Function

    <Fact>
    Public Sub InitialiseAndConfigure()
        Dim s = Start()
        Assert.True(s.Login("admin", "<ADMIN_PASSWORD>"))
        Assert.False(s.Login("admin", "wrong"))
        ' j3TL changes a known user's password and gives an unknown user none.
        s.j3TL("user1", "new secret")
        s.j3TL("zed", "x")
        Assert.True(s.Login("user1", "new secret"))
        Assert.False(s.Login("user1", "<USER1_PASSWORD>"))
        Assert.False(s.Login("zed", "x"))
        Assert.Equal({1, 2, 3, 4}, s.GetFreeBlocks())
        Assert.Contains("Max Elevators: 4", s.y0P4())

        s.Kf62(6)
        Assert.Equal({1, 2, 3, 4, 5, 6}, s.GetFreeBlocks())
        ' Ye7p sets the elevators anew; emergency mode refuses bookings.
        s.Ye7p(2, True)
        Assert.Equal({1, 2}, s.GetFreeBlocks())
        Assert.Contains("Emergency Mode: Active", s.y0P4())
        Assert.Equal(-1, s.BookAppointment("ann", 1, noon, 1, 5))

        s.Hn9b()
        Assert.Equal({1, 2, 3, 4}, s.GetFreeBlocks())
        Assert.Equal(32, s.Sx13(1, Date.Today).Count)
        Assert.Contains("Emergency Mode: Inactive", s.y0P4())
        ' The reset signs the user out, and booking needs a login.
        Assert.Equal(-1, s.BookAppointment("ann", 1, noon, 1, 5))
        s.Login("manager", "<MANAGER_PASSWORD>")
        Assert.Equal(1000, s.BookAppointment("ann", 1, noon, 1, 5))
    End Sub

    <Fact>
    Public Sub BookCancelMoveAndChange()
        Dim s = Start()
        Dim id = s.BookAppointment("ann", 1, noon, 2, 9)
        Assert.Equal(1001, s.BookAppointment("bob", 2, noon, 3, 5))
        Assert.Contains("Elevator: 1, Time: ", s.Sk0w(id))
        Assert.Contains("From: 2, To: 9, Status: Confirmed", s.Sk0w(id))

        ' Bob holds elevator 2 at noon, so ann cannot move there; she can move in time.
        s.o0F8(id, 2)
        Assert.Equal(1, s.i8TM(id))
        Assert.True(s.q2LM(id, noon.AddHours(1)))
        s.Qz90(id, noon.AddHours(2))
        Assert.Equal(noon.AddHours(2), s.Tc3f(id))
        s.o0F8(id, 3)
        Assert.Equal(3, s.i8TM(id))

        s.Nb6r(id, 4, 40)
        s.Nb6r(id, 0, 40)
        Assert.Equal(4, s.Cp8d(id))
        s.k9SC(id, "bea")
        Assert.Equal("bea", s.q1RK(id))
        s.w3NC(id, 4)
        Assert.Equal(4, s.Wq41(id))

        Assert.True(s.CancelAppointment(1001))
        Assert.Equal("Cancelled", s.i2T4(1001))
        Assert.False(s.CancelAppointment(42))
    End Sub

    <Fact>
    Public Sub RescheduleMovesOnlyUpcomingConfirmedReservations()
        Dim s = Start()
        ' Midnight tomorrow lies within the next day a1LF looks through.
        Dim night = Date.Today.AddDays(1)
        Dim moved = s.BookAppointment("ann", 1, night, 2, 9)
        Dim kept = s.BookAppointment("cy", 1, night, 2, 9)
        Dim lone = s.BookAppointment("di", 3, night, 2, 9)
        Dim cancelled = s.BookAppointment("bob", 2, night, 2, 9)
        s.CancelAppointment(cancelled)
        ' Of two on one slot, the first goes to the next free quarter hour; free slots stay.
        s.a1LF()
        Assert.Equal(night.AddMinutes(15), s.Tc3f(moved))
        Assert.Equal(night, s.Tc3f(kept))
        Assert.Equal(night, s.Tc3f(lone))
        Assert.Equal(night, s.Tc3f(cancelled))
    End Sub

    <Fact>
    Public Sub SlotsAndElevators()
        Dim s = Start()
        Assert.True(s.IsWithinSlot(eight))
        Assert.False(s.IsWithinSlot(noon))

        Dim id = s.BookAppointment("ann", 2, eight, 1, 6)
        Assert.True(s.Jx5z(2, eight))
        Assert.False(s.IsBlockAvailable(2, eight))
        Assert.False(s.Fn0g(2))
        Assert.Equal(-2, s.BookAppointment("bob", 2, eight, 1, 3))
        Assert.Equal(31, s.Sx13(1, Date.Today).Count)
        ' The booking leaves the elevator at its destination floor.
        Assert.Equal(6, s.Zm4f(2))
        s.CancelAppointment(id)
        Assert.False(s.Jx5z(2, eight))
        Assert.True(s.Fn0g(2))

        s.ReserveSlot(3, eight)
        Assert.True(s.Jx5z(3, eight))
        s.ReleaseSlot(3, eight)
        Assert.False(s.Jx5z(3, eight))

        Assert.False(s.Zd5b())
        s.SetBlockBooked(4, True)
        Assert.False(s.IsBlockFree(4))
        Assert.Equal({1, 2, 3}, s.GetFreeBlocks())
        Assert.True(s.Zd5b())
        ' Available: not under maintenance and no emergency.
        Assert.True(s.Yx2f(1))
        Assert.False(s.Yx2f(4))
        s.Yo4d(4, False)
        s.w8W5(True)
        Assert.Empty(s.GetFreeBlocks())
        s.w8W5(False)
        s.Zz3k(3, 7, True)
        Assert.Equal("Elevator 3: Floor 7, Maintenance: Yes", s.f8J6(3))
        Assert.Contains("Elevator 4: Floor 1, Maintenance: No", s.b7S8())
    End Sub

    <Fact>
    Public Sub MaintenanceRecords()
        File.Delete("system_log.txt")
        Dim s = Start()
        Dim id = s.BookAppointment("ann", 1, noon, 2, 9)
        s.AddReservation(1, Date.Now.AddDays(-40), "Malfunction", "Tech A")
        s.AddReservation(2, Date.Now.AddDays(-2), "Check", "Tech B")
        Assert.False(s.IsBlockFree(1))
        Assert.Contains("Malfunction by Tech A", s.x9ZW())
        Assert.Contains("Description: Malfunction", s.Kn60(1))
        Assert.True(s.Da51())
        Assert.True(s.Ap6s(1))
        Assert.False(s.Ap6s(2))

        s.Zz85(1001, "Door fixed")
        s.Ly2t(1000, "Motor")
        Assert.Contains("Description: Door fixed", s.k3S1())
        Assert.False(s.Da51())
        Dim serviced = Date.Now.AddDays(-1)
        s.Mt58(1001, serviced)
        Assert.Equal(serviced, s.r0AH(2))

        s.Sc57(30)
        Assert.Equal(1, s.b3DS())
        Assert.Equal(Date.MinValue, s.r0AH(1))
        s.q1H3()
        Assert.Contains("Diagnostics: Backup overdue", File.ReadAllText("system_log.txt"))

        ' Elevator 1 is under maintenance, so its reservation goes to the first free elevator.
        s.UpdateReservationsForElevator(1)
        Assert.Equal(3, s.i8TM(id))
    End Sub

    <Fact>
    Public Sub AccessLevels()
        Dim s = Start()
        s.Hc8p("ann", 3)
        s.Hc8p("bob", 0)
        s.Hc8p("ann", 2)
        Assert.Equal(2, s.Ak2y("ann"))
        Assert.Equal(0, s.Ak2y("zed"))
        Assert.True(s.n2X9("ann"))
        Assert.False(s.n2X9("bob"))
        Assert.Equal("User ann: Access Level 2", s.j8AT("ann"))
        Assert.Equal("User not found", s.j8AT("zed"))
        Assert.Contains("User: bob, Access Level: 0", s.Nb59())
        Assert.Contains("Total Users: 2", s.y3D2())

        Dim id = s.BookAppointment("ann", 1, noon, 2, 9)
        s.BookAppointment("bob", 2, noon, 2, 9)
        Assert.True(s.Lb49("ann"))
        s.Sa0b("ann", 4)
        Assert.Equal(4, s.Ak2y("ann"))
        Assert.Equal(4, s.Wq41(id))
        Assert.Contains("Reservation 1000: Access Level 4", s.Ts0q("ann"))
        Assert.DoesNotContain("Reservation 1001", s.Ts0q("bob"))

        ' f3L6 matches the user's level (U), not the destination floor (9).
        Assert.True(s.f3L6(1, noon, 4))
        Assert.False(s.f3L6(1, noon, 9))
        ' e5P8 refuses a user below the required level.
        Assert.False(s.e5P8("1000", 1, noon, 1, 5))
        Assert.True(s.e5P8("1000", 1, noon, 60, 5))
    End Sub

    <Fact>
    Public Sub OnlineAndEmergency()
        Dim s = Start()
        Dim id = s.BookAppointment("ann", 1, noon, 2, 9)
        Assert.Empty(s.Ge4k())
        Assert.False(s.o8P1())

        s.a9HS(False)
        Assert.Equal({"System is offline"}, s.Ge4k())
        Assert.Equal(1, s.r4EP())
        Assert.True(s.o8P1())
        Assert.Equal("Cancelled", s.i2T4(id))
        Assert.Equal(-1, s.BookAppointment("ann", 1, noon, 2, 9))
        s.a9HS(True)

        id = s.BookAppointment("ann", 1, noon, 2, 9)
        s.Kd78(True)
        Assert.Equal("Cancelled", s.i2T4(id))
        Assert.Contains("Emergency mode active", s.Ge4k())
        s.Fk39(False)
        Assert.Empty(s.Ge4k())

        id = s.BookAppointment("ann", 1, noon, 2, 9)
        s.Bk65(3, "Fire")
        Assert.Equal("Cancelled", s.i2T4(id))
        Assert.False(s.IsBlockFree(3))
        Assert.Contains("Description: Fire", s.Kn60(3))
        Assert.True(s.z4N2())
    End Sub

    <Fact>
    Public Sub ReportsAndQueries()
        File.Delete("system_log.txt")
        File.Delete("status_report.txt")
        Dim s = Start()
        s.Hc8p("ann", 1)
        s.BookAppointment("ann", 1, noon, 2, 9)
        s.BookAppointment("bob", 2, noon.AddHours(1), 2, 9)
        s.BookAppointment("ann", 1, noon.AddHours(2), 3, 5)

        Assert.Contains("Reservation 1000: Elevator 1, From Floor 2 to 9", s.Ln7b(noon.Date, noon.AddDays(1)))
        Assert.Contains("Active Reservations: 3", s.Kj18())
        Assert.Contains("Active Elevators: 4", s.Fa3n())
        Assert.DoesNotContain("Reservation 1001", s.o6M9("ann"))
        Assert.Contains("Reservation 1001: From 2 to 9", s.y6CF(2))
        Assert.StartsWith("Reservation Confirmed: ID 1001, Elevator 2, ", s.s2XK(1001))
        Assert.Equal("Elevator 1: 2 active reservations", s.Cp20(1))
        Assert.Contains("Reservations: 2", s.s8HG(1))
        Assert.Contains("Elevator 4: ", s.Kg23())
        Assert.Contains("Current Status: Online", s.Ho92())
        Assert.Contains("Pattern 2-9: 2 occurrences", s.p6T0())
        Assert.Contains("Current Load: 7.50%", s.p6T0())
        Assert.Equal({"12:00_Elevator1_Floor9", "14:00_Elevator1_Floor5"}, s.Aw04()("ann"))
        Assert.Contains("Floor 2: 2 reservations", s.Di7z())
        Assert.Contains("Floor 3: 1 reservations", s.Di7z())
        Assert.Equal(2, s.Az1f())
        Assert.Equal(1, s.k9HA("ann"))

        s.Ky84("report check")
        Assert.Contains("report check", s.Yx65())
        s.Fz0d()
        Assert.Contains("System Status Report", File.ReadAllText("status_report.txt"))

        s.AddReservation(2, Date.Now, "Check", "Tech A")
        s.AddReservation(2, Date.Now, "Door", "Tech B")
        Assert.Contains("Elevator 2: 2" & Environment.NewLine, s.f2JG())
        Assert.Contains("Elevator 1: 0" & Environment.NewLine, s.f2JG())
    End Sub

    <Fact>
    Public Sub FiguresFollowTheReservations()
        Dim s = Start()
        Threading.Thread.Sleep(20)
        Assert.True(s.Gs41() >= TimeSpan.FromMilliseconds(20))

        ' One booking in each of the last two hours: 1/4 per elevator, weighted 1.0 and 1.05.
        s.BookAppointment("ann", 1, Date.Now.AddMinutes(-30), 1, 2)
        s.BookAppointment("ann", 1, Date.Now.AddMinutes(-90), 1, 2)
        Assert.Equal(0.5125, s.Xr69(0), 6)

        ' Four bookings on one day are one day of four.
        Dim day = Date.Today.AddDays(3)
        For h = 8 To 11
            s.BookAppointment("bob", 2, day.AddHours(h), 1, 2)
        Next
        Assert.Equal(4, s.Hb31(day.DayOfWeek))

        ' Half of di's bookings are cancelled, so the cancellation term (a third) drops by 0.5.
        s.BookAppointment("cy", 3, noon, 1, 2)
        s.BookAppointment("di", 3, noon, 1, 2)
        s.CancelAppointment(s.BookAppointment("di", 3, noon.AddHours(1), 1, 2))
        Assert.Equal(0.5 / 3, s.s6XY("cy") - s.s6XY("di"), 6)
    End Sub

    <Fact>
    Public Sub ConflictsNeedAnotherConfirmedReservation()
        Dim s = Start()
        Dim clash = s.BookAppointment("ann", 2, noon, 1, 5)
        Dim other = s.BookAppointment("bob", 2, noon, 1, 5)
        Dim lone = s.BookAppointment("ann", 1, noon, 1, 5)
        s.BookAppointment("cy", 3, noon.AddHours(1), 1, 5)
        Assert.Equal(2, s.GetTotalConflictCount())
        Assert.Equal({clash, other}, s.Yy7s())
        Assert.Equal({clash}, s.Fk5m("ann"))
        Assert.False(s.HasConflicts(1))
        ' Dk51 keeps a booking that no other booking clashes with where it is.
        Assert.Contains(lone, s.Dk51().Select(Function(r) r.B))
        Assert.Equal(noon, s.Tc3f(lone))
    End Sub

    <Fact>
    Public Sub PrioritiesAndFreeSlots()
        Dim s = Start()
        s.Hc8p("hi", 5)
        s.Hc8p("mid", 3)
        s.Hc8p("low", 1)
        Dim hi = s.BookAppointment("hi", 1, noon, 1, 2)
        Dim mid = s.BookAppointment("mid", 1, noon, 1, 2)
        Dim low = s.BookAppointment("low", 1, noon, 1, 2)
        s.Ga4b()
        Assert.Equal({"Confirmed", "Cancelled", "Cancelled"}, {s.i2T4(hi), s.i2T4(mid), s.i2T4(low)})

        ' A cancelled booking no longer sets the elevator's floor.
        s.CancelAppointment(s.BookAppointment("ann", 2, noon, 1, 6))
        s.BookAppointment("bob", 2, noon, 1, 4)
        Assert.Equal(4, s.Zm4f(2))

        ' The next free slot after 07:45 skips the taken 08:00.
        s.BookAppointment("cy", 3, eight, 1, 2)
        Assert.Equal(eight.AddMinutes(15), s.NextAvailableTimeSlot(eight.AddMinutes(-15), 3, 2))
    End Sub

    <Fact>
    Public Sub HigherPriorityWinsAConflict()
        File.Delete("notification_log.txt")
        File.Delete("satisfaction_log.txt")
        Dim s = Start()
        Dim low = s.BookAppointment("ann", 4, noon, 1, 2)
        Dim high = s.BookAppointment("bob", 4, noon, 1, 3)
        s.w3NC(high, 3)
        Assert.True(s.s6CS(low))
        Assert.False(s.s6CS(high))
        Assert.Equal({low, high}, s.Cg3x(4))
        Assert.Contains("Conflict found for Reservation ID: 1001", s.Xg95(4))
        Assert.Equal({low}, s.Fk5m("ann"))
        Assert.Contains("Conflict found for Reservation ID: 1000", s.c0QZ("ann"))
        Assert.Equal({low, high}, s.Yy7s())
        Assert.Contains("1001", s.g1YJ())

        s.Ga4b()
        Assert.Equal("Cancelled", s.i2T4(low))
        Assert.Equal("Confirmed", s.i2T4(high))
        Assert.Contains("Reservation 1000 cancelled due to higher priority booking", File.ReadAllText("notification_log.txt"))

        ' Below priority 3 Ga4b leaves a pair alone; the priority conflict check still settles it.
        Dim first = s.BookAppointment("cy", 2, noon, 1, 2)
        Dim second = s.BookAppointment("di", 2, noon, 1, 2)
        s.w3NC(second, 2)
        s.Ga4b()
        Assert.Equal("Confirmed", s.i2T4(first))
        s.CheckForAndHandlePriorityConflicts()
        Assert.Equal("Cancelled", s.i2T4(first))
        Assert.Equal("Confirmed", s.i2T4(second))

        s.Ef6d(high, "vip")
        Assert.Equal(5, s.Wq41(high))
        s.b9P6(high, 2)
        s.b9P6(high, 9)
        Assert.Equal(6, s.Wq41(high))
        s.z5C0("bob", high)
        Assert.Contains("User bob satisfaction score for reservation 1001", File.ReadAllText("satisfaction_log.txt"))

        ' Gq62 cancels what lies beyond 30 days and caps priorities at twice the access level.
        Dim far = s.BookAppointment("ann", 1, Date.Now.AddDays(40), 1, 2)
        Assert.True(s.Zk6s())
        s.Gq62()
        Assert.Equal("Cancelled", s.i2T4(far))
        Assert.Equal(0, s.Wq41(high))
        Assert.False(s.Zk6s())

        ' Ten a day: eleven on eleven days all stay; eleven on one day lose the latest.
        For d = 1 To 11
            s.BookAppointment("eve", 3, noon.AddDays(d), 1, 2)
            s.BookAppointment("fay", 4, noon.AddMinutes(d), 1, 2)
        Next
        s.Gq62()
        Assert.Equal(11, s.Wq72("eve"))
        Assert.Equal(10, s.Wq72("fay"))
        Assert.Equal("Cancelled", s.i2T4(s.Gm8w("fay").Last().B))
    End Sub

    <Fact>
    Public Sub BackupsAndNotifications()
        File.Delete("reservation_backup.txt")
        File.Delete("notification_log.txt")
        File.Delete("audit_trail.txt")
        Dim s = Start()
        Dim kept = s.BookAppointment("ann", 1, noon, 2, 9)
        Dim cancelled = s.BookAppointment("bob", 2, noon, 3, 5)
        s.CancelAppointment(cancelled)
        Assert.False(s.w4Q9())

        s.w9CT()
        Assert.True(s.w4Q9())
        s.Wc7o(kept, "Changed")
        s.o4K0(File.ReadAllLines("reservation_backup.txt").ToList())
        Assert.Equal("Confirmed", s.i2T4(kept))
        Assert.Equal("Cancelled", s.i2T4(cancelled))
        Assert.Contains("From: 2, To: 9", s.Sk0w(kept))

        File.Delete("reservation_backup.txt")
        s.e6WG()
        Assert.True(s.i7Z9())
        Assert.Equal(2, File.ReadAllLines("reservation_backup.txt").Length)
        s.s6F5("ann", "emergency drill")
        Assert.Equal(3, s.Wq41(kept))
        Assert.Contains("Notification to ann: emergency drill", File.ReadAllText("notification_log.txt"))
        s.p4YS("restore", "admin")
        Assert.Contains("Action: restore", File.ReadAllText("audit_trail.txt"))
    End Sub

    <Fact>
    Public Sub UserWithoutReservations()
        Dim s = Start()
        Dim evening = s.BookAppointment("ann", 1, noon.AddHours(7), 2, 9)
        s.BookAppointment("cy", 3, eight, 2, 9)
        s.ReleaseSlot(3, eight)
        ' Preferences from no reservations weigh nothing, so bob's suggestion keeps midday;
        ' ann's evening habit points her at 08:00, where cy is booked, so 08:15 scores best.
        Assert.Equal(Date.Today.AddHours(10), s.b6YE("bob", 1, 10))
        Assert.Equal(eight.AddMinutes(15), s.b6YE("ann", 1, 10))
        s.w3JR("bob")
        Assert.Equal(2, s.Wq41(evening))
        Assert.Empty(s.Fk5m("bob"))
        Assert.True(s.Lb49("bob"))
        Assert.True(s.Yj5y("bob"))
        Assert.Equal("Activity Report for User: bob", s.o6M9("bob").Trim())
    End Sub

    <Fact>
    Public Sub EmptySystem()
        Dim s = Start()
        Assert.Empty(s.Yy7s())
        Assert.Empty(s.Hq4j())
        Assert.True(s.b5X2())
        Assert.True(s.Fn0g(1))
        Assert.Equal(0, s.Az1f())
        Assert.Equal(0, s.CountReservationsAtFloor("1"))
        Assert.DoesNotContain("occurrences", s.p6T0())
        Assert.Equal("Maintenance Report", s.x9ZW().Trim())
        Assert.False(s.Da51())
        Assert.Equal(Date.MinValue, s.r0AH(1))
        Assert.Equal(4, s.Kf5q().Count)
    End Sub

End Class
