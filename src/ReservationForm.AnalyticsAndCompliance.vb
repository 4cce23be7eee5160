Imports System.IO
Imports System.Text

Partial Friend NotInheritable Class ReservationForm

    ' Reservations by id


    '====================================================================================
    '== SECURITY AUDIT
    '====================================================================================

    ' PURPOSE: Enforces the reservation rules of the elevator reservation system

    ' Audits security protocols (for compliance checking)
    Public Sub EnforceReservationRules()
        Dim protocols As New List(Of String) From {
        "Maximum 10 reservations per user per day",
        "Priority level capped at access level * 2",
        "No reservations beyond 30 days"
    }

        ' Check system compliance
        For Each reservation As ReservationEntry In reservationsById.Values.ToList()
            ' The limit moves with the clock, so the same reservation can pass on a later run.
            If reservation.Time > DateTime.Now.AddDays(30) Then
                Call CancelReservation(reservation.Id)  ' Cancel non-compliant reservation
            End If

            ' Cap priority levels
            If reservation.Priority > GetAccessLevel(reservation.UserName) * 2 Then
                ' The cap uses the same GetAccessLevel value as the test above; an access level of 3 caps
                ' priority at 6.
                Call SetReservationPriority(reservation.Id, GetAccessLevel(reservation.UserName) * 2)
            End If
        Next

        ' Check user behavior patterns
        Dim userGroups = reservationsById.Values.GroupBy(Function(r) New With {Key r.UserName, Key r.Time.Date}).Select(Function(g) New With {.User = g.Key.UserName, .Day = g.Key.Date, .Total = g.Count()})
        ' Counts the stored reservations per user and day; only days with more than ten are
        ' touched.
        For Each user In userGroups.Where(Function(g) g.Total > 10)
            ' Cancel the reservations beyond the limit
            For Each extra As ReservationEntry In reservationsById.Values.Where(Function(r) r.UserName = user.User AndAlso r.Time.Date = user.Day).OrderBy(Function(r) r.Time).Skip(10)
                ' Ordering by time keeps each user's ten earliest reservations that day, so 13 on
                ' one day lose the three latest.
                Call CancelReservation(extra.Id)
            Next
        Next
    End Sub

    '====================================================================================
    '== ANALYTIC DASHBOARD
    '====================================================================================

    ' PURPOSE: Reports on reservation patterns and elevator utilization

    ' Analyzes elevator usage patterns
    Public Function GetAnalyticsReport() As String
        Dim report As New StringBuilder()
        report.AppendLine("Elevator Reservation Analytics Dashboard")
        report.AppendLine($"System Health: {CalculateSystemHealth():P0}")
        report.AppendLine($"Current Load: {GetSystemLoad():F2}%")
        report.AppendLine($"Active Reservations: {GetActiveReservations().Count}")
        report.AppendLine(vbCrLf & "Top 5 Reservation Patterns:")
        For Each pattern In GetTopTripPatterns()
            report.AppendLine($"Pattern {pattern.Key}: {pattern.Value} occurrences")
        Next
        report.AppendLine(vbCrLf & "Elevator Usage:")

        For Each elevator In GetInServiceElevators()
            report.AppendLine($"Elevator {elevator}: {GetSlotUsagePercent(elevator):F2}%")
        Next

        Return report.ToString()
    End Function

    '====================================================================================
    '== USER SATISFACTION
    '====================================================================================

    ' PURPOSE: Analyzes satisfaction with a reservation

    ' Calculates user satisfaction score (and logs feedback)
    Public Sub RecordSatisfaction(userName As String, reservationId As Integer)
        ' Scores range from 0.3 to 1.0. A confirmed reservation scores at least 0.8 and an
        ' unconfirmed one at most 0.5, so escalation below 0.5 reaches only unconfirmed
        ' reservations that miss a top time or priority term.
        Dim score As Double = 0.0

        ' An unknown id writes nothing and sends no message.
        If reservationsById.ContainsKey(reservationId) Then
            Dim reservation As ReservationEntry = reservationsById(reservationId)

            ' Score based on reservation outcome and time
            score += If(reservation.Status = "Confirmed", 0.5, 0)  ' Confirmation bonus
            score += If(Me.IsWithinSlot(reservation.Time), 0.3, 0.2)    ' Time bonus/penalty
            score += If(Math.Abs(reservation.ToFloor - reservation.FromFloor) < 10, 0.2, 0.1) ' Priority fulfillment

            ' Log feedback
            Dim logLine = $"{System.DateTime.Now}: User {userName} satisfaction score for reservation {reservationId}: {score}"
            ' Relative path, resolved against the process's current directory; one line is
            ' appended per call.
            File.AppendAllText("satisfaction_log.txt", logLine + vbCrLf)

            ' Escalate low-satisfaction cases
            If score < 0.5 Then
                Call SendNotification(userName, $"We noticed issues with reservation {reservationId}. Please contact support.")
            End If
        End If
    End Sub

    '====================================================================================
    '== LOGGING SYSTEM
    '====================================================================================

    ' PURPOSE: Writes audit entries for actions

    ' Logs critical actions for audit trails
    Public Sub WriteAuditEntry(action As String, user As String)
        Dim log As New StringBuilder()
        log.AppendLine($"{DateTime.Now:yyyy-MM-dd HH:mm:ss}")
        log.AppendLine($"User: {user}")
        log.AppendLine($"Action: {action}")
        log.AppendLine($"System Load: {GetSystemLoad():F2}%")
        log.AppendLine($"Error Count: {GetErrorCount()}")
        log.AppendLine("---")

        ' Each entry is a block of lines ending in "---".
        System.IO.File.AppendAllText("audit_trail.txt", log.ToString())
    End Sub

    '====================================================================================
    '== SYSTEM METRICS
    '====================================================================================

    ' PURPOSE: Forecasts demand and calculates an overall score

    ' Forecasts the reservations for a day of the week
    Public Function ForecastReservations(day As DayOfWeek) As Integer
        ' Reservation counts on that day of the week
        Dim dailyCounts = reservationsById.Values.Where(Function(r) r.Time.DayOfWeek = day).GroupBy(Function(r) r.Time.Date).Select(Function(g) g.Count()).ToList()

        If dailyCounts.Count = 0 Then Return 0  ' No data available

        ' Adjust by the latest trend
        Dim adjustment As Double = If(dailyCounts.Last() > dailyCounts.Average(), 1.1, 0.9)
        ' Groups are keyed on the date. Counts 2, 4 and 3 average 3; the last count (3) is not
        ' above that, so 3 × 0.9 = 2.7 becomes 3. CInt rounds halves to even.
        Return CInt(dailyCounts.Average() * adjustment)
    End Function

    ' Calculates the score of a user's reservations
    Public Function CalculateUserScore(userName As String) As Double
        Dim metrics As New Dictionary(Of String, Double)
        Dim userReservations = reservationsById.Values.Where(Function(r) r.UserName = userName)
        ' Math.Max(1, …) keeps a user with no reservations from dividing by zero; that user scores
        ' 0, 1 and the feedback term.
        metrics.Add("CompletionRate", userReservations.Count(Function(r) r.Status = "Completed") / Math.Max(1, userReservations.Count()))
        metrics.Add("CancellationRate", 1 - (userReservations.Count(Function(r) r.Status = "Cancelled") / Math.Max(1, userReservations.Count())))
        ' Every five matching lines add 1.0 with no cap, so ten lines give 2.0 and can lift the
        ' average above 1. Without the file this term is 0.5.
        metrics.Add("FeedbackScore", If(File.Exists("feedback_log.txt"),
                            File.ReadAllLines("feedback_log.txt").Count(Function(line) line.Contains(userName) AndAlso line.Contains("Satisfied")) / 5.0,
                            0.5))

        Return metrics.Values.Average()
    End Function

    '====================================================================================
    '== RECOMMENDATION ENGINE
    '====================================================================================

    ' PURPOSE: Rates reservation slots

    ' Rates a floor and time for a reservation
    Public Function RateSlot(elevatorId As Integer, time As DateTime) As Double
        ' Reservations on the elevator in the last 30 days
        Dim recent = reservationsById.Values.Where(Function(r) r.ElevatorId = elevatorId AndAlso r.Time > time.AddDays(-30))
        Dim score As Double = 0
        ' Each recent reservation adds 0.4, so two of them alone give 0.8. The window has only a
        ' lower bound, so reservations after the given time also count.
        score += recent.Count() * 0.4               ' Popularity
        score += If(IsWithinSlot(time), 0.3, 0)              ' Time appeal
        score += (GetSlotUsagePercent(elevatorId) / 100) * 0.3           ' Usage
        ' Example: two recent, appealing time and 50% usage give 0.8 + 0.3 + 0.15 = 1.25, capped
        ' to 1.0.
        Return Math.Min(score, 1.0)                  ' Capped score
    End Function

    '====================================================================================
    '== RESERVATION OPTIMIZATION
    '====================================================================================

    ' PURPOSE: Moves upcoming reservations to less busy slots

    ' The five most frequent trips, keyed "from-to" floor, with their counts
    Public Function GetTopTripPatterns() As Dictionary(Of String, Integer)
        Return reservationsById.Values.GroupBy(Function(r) $"{r.FromFloor}-{r.ToFloor}").OrderByDescending(Function(g) g.Count()).Take(5).ToDictionary(Function(g) g.Key, Function(g) g.Count())
    End Function

    ' Upcoming confirmed reservations are the ones OptimizeReservationTimes may move
    Private Function IsUpcomingConfirmed(reservation As ReservationEntry) As Boolean
        Return IsActiveReservation(reservation.Id)
    End Function

    ' Optimizes reservation scheduling
    Public Sub OptimizeReservationTimes()
        Dim pending = reservationsById.Values.Where(AddressOf IsUpcomingConfirmed)
        For Each reservation In pending.OrderBy(Function(r) r.ElevatorId)
            ' Starts at the booked time; a booking whose slot is not busy keeps it, as TryRescheduleReservation refuses
            ' the slot the booking itself holds.
            Dim optimalTime = reservation.Time

            ' Move on in 15-minute steps while the slot is busy, within the next day
            Do While optimalTime < DateTime.Now.AddDays(1) AndAlso HasConflictingReservation(reservation.ElevatorId, optimalTime, reservation.Id)
                ' Busy means another confirmed reservation on the same elevator at that time.
                optimalTime = optimalTime.AddMinutes(15)
            Loop

            ' Notify the user when the reservation was moved
            If TryRescheduleReservation(reservation.Id, optimalTime) Then
                ' Sent only when TryRescheduleReservation returns True.
                SendNotification(reservation.UserName, $"Reservation {reservation.Id} rescheduled to {optimalTime:HH:mm} for optimal performance")
            End If
        Next
    End Sub

End Class
