' Cancels lower-priority reservations that clash with high-priority bookings in confirmed slots,
' and estimates elevator load from the last day's reservations, with both reading the shared
' reservationsById dictionary.
Partial Friend NotInheritable Class ReservationForm

    Public Sub EnforceHighPriorityBookings()
        Dim reservations As Dictionary(Of Integer, ReservationEntry) = reservationsById
        ' Only priority 3 and above is enforced, highest first, with earlier times breaking ties.
        Dim priorityBookings As List(Of ReservationEntry) = reservations.Values.Where(Function(item) item.Priority >= 3).OrderByDescending(Function(item) item.Priority).ThenBy(Function(item) item.Time).ToList()

        For Each booking In priorityBookings
            If (HasConfirmedReservationAt(booking.ElevatorId, booking.Time)) Then
                ' Comparing B keeps the booking out of its own conflicts, and only lower priorities
                ' give way.
                Dim conflicts = reservations.Values.Where(Function(item) item.ElevatorId = booking.ElevatorId AndAlso item.Time = booking.Time AndAlso item.Id <> booking.Id AndAlso item.Priority < booking.Priority).ToList()
                ' ToList has fixed the conflict set before any cancellation runs.
                For Each conflict In conflicts
                    CancelReservation(conflict.Id)
                    Call SendNotification(conflict.UserName, $"Reservation {conflict.Id} cancelled due to higher priority booking")
                Next
            End If
        Next
    End Sub

    Public Function ForecastHourlyLoad(hoursAhead As Integer) As Double
        Dim samples As New List(Of Double)()

        For hoursAgo As Integer = 1 To 24
            Dim sampleTime As DateTime = Date.Now.AddHours(-hoursAgo)
            ' That hour's reservations per elevator.
            samples.Add(reservationsById.Values.Where(Function(r) r.Time >= sampleTime AndAlso r.Time < sampleTime.AddHours(1)).Count() / config.ElevatorCount)
        Next

        ' Only hours 1–6 ago count, weighted 1.00 to 1.25; at 0.5 per elevator each hour, the
        ' score is 0.5 × 6.75 = 3.375.
        Dim score As Double = samples.Take(6).Select(Function(value, index) value * (1 + index * 0.05)).Sum()

        ' VB "/" divides as Double, so 12 hours ahead scales by 1.5; the result is capped at 1.0.
        Return Math.Min(score * (1 + hoursAhead / 24), 1.0)
    End Function

End Class
