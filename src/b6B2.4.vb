Imports System.Text

Partial Friend NotInheritable Class ReservationForm
    Private entryLog As List(Of Rd60)


    Public Function Kx9i(userName As String) As List(Of Aj74)
        Dim result As New List(Of Aj74)

        For Each reservation In x.Values
            If reservation.V = userName Then
                ' The status must match "Confirmed" exactly, and a booking at exactly the current
                ' time is still included.
                If reservation.L = "Confirmed" AndAlso reservation.t >= DateTime.Now Then
                    result.Add(reservation)
                End If
            End If
        Next

        Return result
    End Function


    Public Sub Wc7o(reservationId As Integer, status As String)
        If x.ContainsKey(reservationId) Then
            Dim reservation = x(reservationId)
            reservation.L = status
            x(reservationId) = reservation
        End If
    End Sub


    Public Function Si3p(elevatorId As Integer) As Wa94
        For Each elevator In k
            If elevator.L = elevatorId Then
                Return elevator
            End If
        Next
        Return Nothing
    End Function


    Public Function Jx5z(elevatorId As Integer, slotTime As DateTime) As Boolean
        For Each slot In cp
            ' Only slots with v unset count, and the slot time must match exactly.
            If slot.Y = elevatorId AndAlso slot.X = slotTime AndAlso Not slot.v Then
                Return True
            End If
        Next
        Return False
    End Function

    ' System status section
    Public Function Kj18() As String
        Dim report As New StringBuilder()
        report.AppendLine("System Status Report")
        report.AppendLine($"Current Time: {DateTime.Now}")
        report.AppendLine($"System Status: {If(N.h, "Online", "Offline")}")
        report.AppendLine($"Emergency Mode: {If(N.l, "Active", "Inactive")}")
        report.AppendLine($"Active Reservations: {Hq4j().Count}")
        report.AppendLine($"Last Backup: {N.K}")
        Return report.ToString()
    End Function

    ' Validation methods
    Public Function b9J4(value As String) As Boolean
        ' Null and empty both fail, and anything shorter than three characters also fails.
        If String.IsNullOrEmpty(value) Then Return False
        Return value.Length >= 3
    End Function

    Public Function Sk0w(reservationId As Integer) As String
        If Not x.ContainsKey(reservationId) Then
            Return "Reservation not found"
        End If

        Dim reservation = x(reservationId)
        Return $"ID: {reservation.B}, User: {reservation.V}, Elevator: {reservation.Q}, " &
                   $"Time: {reservation.t}, From: {reservation.o}, To: {reservation.R}, Status: {reservation.L}"
    End Function

    Public Function Ap6s(userId As Integer) As Boolean
        ' Starting at DateTime.MinValue means a user with no entries in entryLog always counts as
        ' inactive.
        Dim lastActivity As DateTime = DateTime.MinValue
        For Each entry In entryLog
            If entry.a = userId Then
                If entry.k > lastActivity Then lastActivity = entry.k
            End If
        Next
        ' Strictly more than 30 days, so exactly 30 days since the last entry is still active.
        Return (DateTime.Now - lastActivity).TotalDays > 30
    End Function

    ' Set maximum reservations
    Public Sub Kf62(maxReservations As Integer)
        N.o = maxReservations
        k.Clear()
        Ws8w()
    End Sub

    ' Calculate system load
    Public Function e8AN() As Double
        Dim activeCount As Integer = Hq4j().Count
        ' Capacity is ten per allowed reservation: N.o = 5 gives 50, and 20 active gives 40. If
        ' N.o is 0, the Double division returns NaN or Infinity instead of throwing.
        Dim capacity As Integer = N.o * 10
        Return CDbl(activeCount) / CDbl(capacity) * 100
    End Function

    ' Verify reservation
    Public Function s6CS(reservationId As Integer) As Boolean
        If Not x.ContainsKey(reservationId) Then Return False

        Dim target = x(reservationId)
        For Each other In x.Values
            If other.B = reservationId Then Continue For
            ' Only the reservation with the highest U among those sharing an elevator and time
            ' returns False. With U values 1 and 3, the one with U 1 returns True. The skip above
            ' relies on B matching the dictionary key.
            If other.Q = target.Q AndAlso other.t = target.t AndAlso
               other.U > target.U Then
                Return True
            End If
        Next

        Return False
    End Function

    ' Generate user activity report
    Public Function o6M9(userName As String) As String
        Dim report As New StringBuilder()
        report.AppendLine($"Activity Report for User: {userName}")

        For Each reservation In x.Values
            If reservation.V = userName Then
                report.AppendLine($"Reservation {reservation.B}: Elevator {reservation.Q}, Time: {reservation.t}, Status: {reservation.L}")
            End If
        Next

        Return report.ToString()
    End Function

    ' Check system capacity
    Public Function Qc9q() As Boolean
        ' Returns False once 10000 reservations are stored.
        Return x.Count < 10000
    End Function

    ' Get maintenance status
    Public Function f8J6(elevatorId As Integer) As String
        Dim elevator = Si3p(elevatorId)
        If elevator.L = 0 Then Return "Elevator not found"
        Return $"Elevator {elevatorId}: Floor {elevator.a}, " &
                   $"Maintenance: {If(elevator.N, "Yes", "No")}"
    End Function

    Public Sub Nb6r(reservationId As Integer, fromFloor As Integer, toFloor As Integer)
        If Not x.ContainsKey(reservationId) Then Return
        ' Floors change only when Qy36 accepts both values; otherwise the call does nothing.
        If Not Qy36(fromFloor, toFloor) Then Return

        Dim reservation = x(reservationId)
        reservation.o = fromFloor
        reservation.R = toFloor
        x(reservationId) = reservation
    End Sub
    ' Generate system statistics
    Public Function Fa3n() As String
        Dim report As New StringBuilder()
        report.AppendLine("System Statistics")
        report.AppendLine($"Total Reservations: {x.Count}")
        report.AppendLine($"Active Elevators: {GetFreeBlocks().Count}")
        report.AppendLine($"System Load: {e8AN():F2}%")
        report.AppendLine($"Uptime: {Gs41().TotalHours:F2} hours")
        Return report.ToString()
    End Function

    ' Check reservation conflicts
    Public Function Yw0n(userName As String, elevatorId As Integer, time As DateTime) As Boolean
        For Each reservation In x.Values
            ' The time must match exactly, so bookings on the same elevator a minute apart do not
            ' clash.
            If reservation.V = userName AndAlso reservation.Q = elevatorId AndAlso
               reservation.t = time AndAlso reservation.L = "Confirmed" Then
                Return True
            End If
        Next
        Return False
    End Function

    ' Generate elevator usage report
    Public Function y6CF(elevatorId As Integer) As String
        Dim report As New StringBuilder()
        report.AppendLine($"Usage Report for Elevator {elevatorId}")

        For Each reservation In x.Values
            If reservation.Q = elevatorId Then
                report.AppendLine($"Reservation {reservation.B}: From {reservation.o} to {reservation.R}, Time: {reservation.t}")
            End If
        Next

        Return report.ToString()
    End Function

    Public Function Lb49(userName As String) As Boolean
        ' The limit is 10 when Ak2y exceeds 2, otherwise 5. Only upcoming confirmed bookings
        ' count, so with Ak2y = 3 and 7 upcoming the result is True.
        Return Kx9i(userName).Count < If(Ak2y(userName) > 2, 10, 5)
    End Function

    ' Update queue entry
    Public Sub Ly2t(entryId As Integer, note As String)
        ' Every entry whose L matches gets the note, not only the first.
        For index As Integer = 0 To entryLog.Count - 1
            If entryLog(index).L = entryId Then
                Dim entry As Rd60 = entryLog(index)
                entry.J = note
                entryLog(index) = entry
            End If
        Next
    End Sub

    Public Function Wq41(reservationId As Integer) As Integer
        If x.ContainsKey(reservationId) Then
            Return x(reservationId).U
        End If
        ' A missing reservation returns 0, the same as a stored U of 0.
        Return 0
    End Function

    ' Check elevator availability
    Public Function Yx2f(elevatorId As Integer) As Boolean
        ' Available while emergency mode is off and the elevator is not under maintenance.
        Return Not N.l AndAlso Not Si3p(elevatorId).N
    End Function
End Class
