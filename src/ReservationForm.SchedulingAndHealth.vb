' Checks, scores and reschedules the reservations held in reservationsById, and resizes the slots
' in timeSlots. ScheduleReservations and ApplyUserPreferences confirm, move or reprioritise
' entries through SetReservationStatus, RescheduleReservation and SetReservationPriority, so
' running one changes what the other methods see afterwards. Several health figures reuse the same
' inputs (GetSystemLoad, GetErrorLog, IsBackupRecent). MeasurePerformance books a real reservation
' and removes it when it finishes.
Imports System.IO

Partial Friend NotInheritable Class ReservationForm


    Public Sub RunDiagnostics()
        Dim diagnostics As New List(Of String)
        If GetSystemLoad() > 90 Then diagnostics.Add("High system load detected")
        If GetErrorLog().Count > 0 Then diagnostics.Add("System errors present")
        If Not IsBackupRecent() Then diagnostics.Add("Backup overdue")
        For Each elevatorId As Integer In GetInServiceElevators()
            If NeedsMaintenance(elevatorId) Then diagnostics.Add($"Elevator {elevatorId} requires maintenance")
        Next
        ' Findings are gathered first and written as one log line; a clean run logs nothing.
        If diagnostics.Any() Then LogMessage($"Diagnostics: {String.Join("; ", diagnostics)}")
    End Sub

    Public Sub ApplyUserPreferences(userName As String)
        Dim preferences As Dictionary(Of String, Double) = GetUserPreferences(userName)
        ' This query is lazy, so it is re-evaluated against the current reservations on every
        ' Contains call in the loop below. It keeps the two destination floors with the most real
        ' trips.
        Dim busiestFloors = reservationsById.Values.Where(Function(entry) entry.Time > DateTime.MinValue AndAlso entry.ToFloor <> entry.FromFloor).
        GroupBy(Function(entry) entry.ToFloor).OrderByDescending(Function(g) g.Count()).Take(2).
        Select(Function(g) g.Key)
        ' ToList takes a snapshot, so the loop does not enumerate reservationsById while its body
        ' updates reservations. Only entries with Priority above 0 are considered.
        For Each reservation In reservationsById.Values.Where(Function(r) r.Priority > 0).ToList()
            ' The key always exists because GetUserPreferences adds it. Example: 3 of 4 evening
            ' bookings gives 0.75, which passes the 0.7 threshold.
            If preferences("PeakHourPreference") > 0.7 AndAlso Not IsWithinSlot(reservation.Time) Then
                RescheduleReservation(reservation.Id, NextAvailableTimeSlot(reservation.Time, reservation.FromFloor, reservation.ToFloor))
            End If
            ' A reservation can be both moved and promoted in one pass. Priority + 1 is based on
            ' the value read when the snapshot was taken.
            If busiestFloors.Contains(reservation.ToFloor) Then SetReservationPriority(reservation.Id, reservation.Priority + 1)
        Next
    End Sub

    Public Function GetUserPreferences(userName As String) As Dictionary(Of String, Double)
        Dim preferences As New Dictionary(Of String, Double)()
        Dim userReservations = reservationsById.Values.Where(Function(r) r.UserName = userName)
        ' Share of the user's reservations at 18:00 or later, e.g. 3 of 4 gives 0.75; a user with no
        ' reservations gets 0.
        preferences.Add("PeakHourPreference", userReservations.Count(Function(r) r.Time.Hour >= 18) / Math.Max(1, userReservations.Count()))
        Return preferences
    End Function

    Public Function ScheduleReservations() As List(Of ReservationEntry)
        Dim result As New List(Of ReservationEntry)()
        ' Handles reservations by ElevatorId, then earliest slot first.
        For Each reservation In reservationsById.Values.Where(Function(r) r.Time > DateTime.MinValue AndAlso r.ToFloor <> r.FromFloor).OrderBy(Function(r) r.ElevatorId).ThenBy(Function(r) r.Time)
            ' A reservation that conflicts with nothing on its elevator is confirmed as is.
            If Not HasConflictingReservation(reservation.ElevatorId, reservation.Time, reservation.Id) Then
                SetReservationStatus(reservation.Id, "Confirmed")
                result.Add(reservation)
            Else
                Dim newSlot = NextAvailableTimeSlot(reservation.Time, reservation.FromFloor, reservation.ToFloor)
                ' If no other slot is found, the reservation stays unconfirmed and is left out of
                ' the result.
                If newSlot <> reservation.Time Then
                    RescheduleReservation(reservation.Id, newSlot)
                    SetReservationStatus(reservation.Id, "Confirmed")
                    result.Add(reservation)
                End If
            End If
        Next
        Return result
    End Function

    Public Function MeasurePerformance() As Dictionary(Of String, Double)
        Dim res As New Dictionary(Of String, Double)()
        Dim stopwatch As New Stopwatch()

        stopwatch.Start()
        Dim reservationId = BookReservation("test", 1, DateTime.Now.AddHours(1), 1, 10)
        stopwatch.Stop()
        ' ElapsedMilliseconds is a Long, widened to Double for the dictionary.
        res.Add("ReservationCreationTime", stopwatch.ElapsedMilliseconds)

        stopwatch.Restart()
        GetStatusReport()
        stopwatch.Stop()
        res.Add("ReportGenerationTime", stopwatch.ElapsedMilliseconds)

        stopwatch.Restart()
        FindAllConflicts()
        stopwatch.Stop()
        res.Add("ConflictCheckTime", stopwatch.ElapsedMilliseconds)
        reservationsById.Remove(reservationId)

        Return res
    End Function

    Public Sub ApplyAdaptiveScheduling()
        Dim load = GetSystemLoad()
        ' Load 85 gives 0.8 (12-minute slots), load 20 gives 1.2 (18-minute slots), and anything
        ' else gives 15 minutes.
        Dim factor = If(load > 80, 0.8, If(load < 30, 1.2, 1.0))
        ' Loops over a copy, because writing through timeSlots's indexer while enumerating timeSlots itself
        ' throws InvalidOperationException.
        For Each item In timeSlots.ToList()
            Dim updated = item
            updated.EndTime = item.StartTime.AddMinutes(15 * factor)
            updated.IsAvailable = IsElevatorFreeAt(item.ElevatorId, item.StartTime)
            ' IndexOf finds the original slot's position in the live list so the updated value can
            ' replace it.
            timeSlots(timeSlots.IndexOf(item)) = updated
        Next
        LogMessage($"Adaptive scheduling applied with factor {factor}")
    End Sub

    Public Function IsHighScoreReservation(reservation As ReservationEntry) As Boolean
        ' VB "/" always yields Double. Example: Priority 1, peak slot, 10 floors, load 50 gives
        ' 0.4+0.3+0.04+0.05=0.79.
        Dim score = 0.0, features As New Dictionary(Of String, Double) From {
            {"Priority", reservation.Priority},
            {"TimeSlot", If(IsWithinSlot(reservation.Time), 1, 0)},
            {"FloorDistance", Math.Abs(reservation.ToFloor - reservation.FromFloor) / 50},
            {"ElevatorLoad", GetSlotUsagePercent(reservation.ElevatorId) / 100}
        }
        Dim weights = New Dictionary(Of String, Double) From {
            {"Priority", 0.4}, {"TimeSlot", 0.3}, {"FloorDistance", 0.2}, {"ElevatorLoad", 0.1}
        }
        ' Each feature key must have an entry in weights, or the lookup throws
        ' KeyNotFoundException.
        For Each kv In features
            score += kv.Value * weights(kv.Key)
        Next
        ' Any Priority of 2 or more passes alone (0.8). Priority 1 needs more than 0.1 from the rest.
        Return score > 0.5
    End Function

    Public Function CalculateSystemHealth() As Double
        Dim factors = New List(Of Double)
        ' Example: load 40, a recent backup and 2 logged errors give (0.6 + 1 + 0.8) / 3 = 0.8.
        ' More than 10 errors makes the error factor negative.
        factors.Add(1 - GetSystemLoad() / 100)
        factors.Add(If(IsBackupRecent(), 1, 0.5))
        factors.Add(1 - GetErrorLog().Count / 10)
        Return factors.Average()
    End Function

    Public Sub RecordFeedback(reservationId As Integer, rating As Integer)
        ' An unknown id or a rating outside 1 to 5 returns silently, with nothing written.
        If Not reservationsById.ContainsKey(reservationId) OrElse rating < 1 OrElse rating > 5 Then Exit Sub
        ' The relative path resolves against the process's current directory.
        File.AppendAllText("feedback_log.txt", $"{DateTime.Now}: Reservation {reservationId} rated {rating}/5" & vbCrLf)
        ' Ratings of 1 or 2 raise priority by one each time, so repeated low ratings keep raising
        ' it.
        If rating < 3 Then
            Dim reservation As ReservationEntry = reservationsById(reservationId)
            SetReservationPriority(reservationId, reservation.Priority + 1)
            LogMessage($"Low feedback for reservation {reservationId}, priority increased")
        End If
    End Sub

    Public Function RankElevatorsForMaintenance() As List(Of Integer)
        Dim scores As New Dictionary(Of Integer, Double)
        For Each elevatorId As Integer In GetInServiceElevators()
            Dim usage = CountConfirmedReservations(elevatorId)
            Dim daysSinceService = (DateTime.Now - GetLastMaintenanceDate(elevatorId)).TotalDays
            ' The maintenance records kept for this elevator.
            Dim extra = GetElevatorMaintenanceRecords(elevatorId).Count
            ' Example: 500 confirmed trips, 60 days since service and 5 records give 0.2 + 0.8 +
            ' 0.1 = 1.1, so elapsed days dominate. A duplicate id from GetInServiceElevators would
            ' make Add throw.
            scores.Add(elevatorId, usage / 1000 * 0.4 + daysSinceService / 30 * 0.4 + extra / 10 * 0.2)
        Next
        ' Highest score comes first. OrderByDescending is stable, so ties keep the order the
        ' elevators were returned in.
        Return scores.OrderByDescending(Function(kvp) kvp.Value).Select(Function(kvp) kvp.Key).ToList()
    End Function

End Class
