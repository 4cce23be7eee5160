' Answers queries, builds text reports and applies small edits over the form's shared state: the
' reservationsById dictionary keyed by reservation Id, the elevators and timeSlots lists, config,
' and the entryLog maintenance list declared here. Each setter looks a reservation or entry up by
' its Id, changes fields on the local value and writes it back into the collection, and silently
' does nothing for an unknown Id. Reports build their text line by line in a StringBuilder.
' Several checks use GetActiveReservationsForUser, FindElevator and GetSystemLoad, so changes to
' those also change IsUnderBookingLimit, GetMaintenanceStatus, IsElevatorAvailable and
' GetSystemStatistics.
Imports System.Text

Partial Friend NotInheritable Class ReservationForm
    ''' <summary>
    ''' Maintenance history. NeedsMaintenance reads it, and SetMaintenanceNotes edits its entries in
    ''' place by index.
    ''' </summary>
    Private entryLog As List(Of MaintenanceEntry)


    ''' <summary>
    ''' Collects the user's bookings whose Status is exactly "Confirmed" and whose Time is now or
    ''' later. A past booking or one with any other status is left out, and a user with no match
    ''' gives an empty list.
    ''' </summary>
    Public Function GetActiveReservationsForUser(userName As String) As List(Of ReservationEntry)
        Dim result As New List(Of ReservationEntry)

        For Each reservation In reservationsById.Values
            If reservation.UserName = userName Then
                If reservation.Status = "Confirmed" AndAlso reservation.Time >= DateTime.Now Then
                    result.Add(reservation)
                End If
            End If
        Next

        Return result
    End Function


    ''' <summary>
    ''' Accepts any status text, but only "Confirmed" counts in the active and conflict checks here,
    ''' so any other value takes the booking out of them.
    ''' </summary>
    Public Sub SetReservationStatus(reservationId As Integer, status As String)
        If reservationsById.ContainsKey(reservationId) Then
            Dim reservation = reservationsById(reservationId)
            reservation.Status = status
            ' Stores the changed reservation back under its key so the dictionary holds the new
            ' status.
            reservationsById(reservationId) = reservation
        End If
    End Sub


    ''' <summary>
    ''' Returns the first elevator whose Id matches, or Nothing when none does.
    ''' </summary>
    Public Function FindElevator(elevatorId As Integer) As ElevatorEntry
        For Each elevator In elevators
            If elevator.Id = elevatorId Then
                Return elevator
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' True only when a slot for this elevator starts at exactly slotTime and is marked
    ''' unavailable. A time with no slot, or an available one, gives False.
    ''' </summary>
    Public Function IsSlotTaken(elevatorId As Integer, slotTime As DateTime) As Boolean
        For Each slot In timeSlots
            If slot.ElevatorId = elevatorId AndAlso slot.StartTime = slotTime AndAlso Not slot.IsAvailable Then
                Return True
            End If
        Next
        Return False
    End Function

    ' System status section
    Public Function GetStatusReport() As String
        Dim report As New StringBuilder()
        report.AppendLine("System Status Report")
        report.AppendLine($"Current Time: {DateTime.Now}")
        report.AppendLine($"System Status: {If(config.IsOnline, "Online", "Offline")}")
        report.AppendLine($"Emergency Mode: {If(config.IsEmergencyMode, "Active", "Inactive")}")
        report.AppendLine($"Active Reservations: {GetActiveReservations().Count}")
        report.AppendLine($"Last Backup: {config.LastBackupTime}")
        Return report.ToString()
    End Function

    ' Validation methods
    Public Function HasMinimumLength(value As String) As Boolean
        ' Null and empty both fail. "ab" gives False, and "abc" reaches the minimum of 3.
        If String.IsNullOrEmpty(value) Then Return False
        Return value.Length >= 3
    End Function

    Public Function GetReservationDetails(reservationId As Integer) As String
        If Not reservationsById.ContainsKey(reservationId) Then
            Return "Reservation not found"
        End If

        Dim reservation = reservationsById(reservationId)
        Return $"ID: {reservation.Id}, User: {reservation.UserName}, Elevator: {reservation.ElevatorId}, " &
                   $"Time: {reservation.Time}, From: {reservation.FromFloor}, To: {reservation.ToFloor}, Status: {reservation.Status}"
    End Function

    Public Function NeedsMaintenance(elevatorId As Integer) As Boolean
        ' With no log entry for the elevator, MinValue stays in place, the gap is thousands of
        ' years and the result is True.
        Dim lastMaintenance As DateTime = DateTime.MinValue
        For Each entry In entryLog
            If entry.ElevatorId = elevatorId Then
                If entry.ServiceDate > lastMaintenance Then lastMaintenance = entry.ServiceDate
            End If
        Next
        ' The comparison is strict. Service 30.5 days ago gives True, and exactly 30 days ago
        ' gives False.
        Return (DateTime.Now - lastMaintenance).TotalDays > 30
    End Function

    ' Set maximum reservations
    Public Sub SetElevatorCount(elevatorCount As Integer)
        ' The new count goes into config before the list is emptied and GenerateElevators runs.
        ' GetSystemLoad also reads this count as its capacity.
        config.ElevatorCount = elevatorCount
        elevators.Clear()
        GenerateElevators()
    End Sub

    ' Calculate system load
    Public Function GetSystemLoad() As Double
        Dim activeCount As Integer = GetActiveReservations().Count
        ' Capacity is ten per allowed reservation: config.ElevatorCount = 5 gives 50, and 20 active gives 40. If
        ' config.ElevatorCount is 0, the Double division returns NaN or Infinity instead of throwing.
        Dim capacity As Integer = config.ElevatorCount * 10
        Return CDbl(activeCount) / CDbl(capacity) * 100
    End Function

    ' Verify reservation
    Public Function IsOutranked(reservationId As Integer) As Boolean
        If Not reservationsById.ContainsKey(reservationId) Then Return False

        Dim target = reservationsById(reservationId)
        For Each other In reservationsById.Values
            If other.Id = reservationId Then Continue For
            ' Only the reservation with the highest Priority among those sharing an elevator and time
            ' returns False. With priorities 1 and 3, the one with priority 1 returns True. The skip above
            ' relies on B matching the dictionary key.
            If other.ElevatorId = target.ElevatorId AndAlso other.Time = target.Time AndAlso
               other.Priority > target.Priority Then
                Return True
            End If
        Next

        Return False
    End Function

    ' Generate user activity report
    Public Function GetUserActivityReport(userName As String) As String
        Dim report As New StringBuilder()
        report.AppendLine($"Activity Report for User: {userName}")

        For Each reservation In reservationsById.Values
            If reservation.UserName = userName Then
                report.AppendLine($"Reservation {reservation.Id}: Elevator {reservation.ElevatorId}, Time: {reservation.Time}, Status: {reservation.Status}")
            End If
        Next

        Return report.ToString()
    End Function

    ' Check system capacity
    Public Function HasStorageCapacity() As Boolean
        ' Counts every stored reservation whatever its status, so 9,999 gives True and 10,000
        ' gives False.
        Return reservationsById.Count < 10000
    End Function

    ' Get maintenance status
    Public Function GetMaintenanceStatus(elevatorId As Integer) As String
        Dim elevator = FindElevator(elevatorId)
        ' An Id of 0 is read as not found.
        If elevator.Id = 0 Then Return "Elevator not found"
        Return $"Elevator {elevatorId}: Floor {elevator.CurrentFloor}, " &
                   $"Maintenance: {If(elevator.IsUnderMaintenance, "Yes", "No")}"
    End Function

    Public Sub SetReservationFloors(reservationId As Integer, fromFloor As Integer, toFloor As Integer)
        If Not reservationsById.ContainsKey(reservationId) Then Return
        ' Floors change only when IsValidRoute accepts both values; otherwise the call does nothing.
        If Not IsValidRoute(fromFloor, toFloor) Then Return

        Dim reservation = reservationsById(reservationId)
        reservation.FromFloor = fromFloor
        reservation.ToFloor = toFloor
        reservationsById(reservationId) = reservation
    End Sub
    ' Generate system statistics
    Public Function GetSystemStatistics() As String
        Dim report As New StringBuilder()
        report.AppendLine("System Statistics")
        report.AppendLine($"Total Reservations: {reservationsById.Count}")
        report.AppendLine($"Active Elevators: {GetInServiceElevators().Count}")
        ' The :F2 format shows two decimals, so a load of 40 prints as "40.00%".
        report.AppendLine($"System Load: {GetSystemLoad():F2}%")
        report.AppendLine($"Uptime: {GetUptime().TotalHours:F2} hours")
        Return report.ToString()
    End Function

    ' Check reservation conflicts
    Public Function HasReservationAt(userName As String, elevatorId As Integer, time As DateTime) As Boolean
        ' Needs an exact match on user, elevator and Time with status "Confirmed", and unlike the
        ' active list it also matches bookings in the past.
        For Each reservation In reservationsById.Values
            If reservation.UserName = userName AndAlso reservation.ElevatorId = elevatorId AndAlso
               reservation.Time = time AndAlso reservation.Status = "Confirmed" Then
                Return True
            End If
        Next
        Return False
    End Function

    ' Generate elevator usage report
    Public Function GetElevatorUsageReport(elevatorId As Integer) As String
        Dim report As New StringBuilder()
        report.AppendLine($"Usage Report for Elevator {elevatorId}")

        ' Lists every reservation for the elevator regardless of status or time, in the
        ' dictionary's enumeration order.
        For Each reservation In reservationsById.Values
            If reservation.ElevatorId = elevatorId Then
                report.AppendLine($"Reservation {reservation.Id}: From {reservation.FromFloor} to {reservation.ToFloor}, Time: {reservation.Time}")
            End If
        Next

        Return report.ToString()
    End Function

    Public Function IsUnderBookingLimit(userName As String) As Boolean
        ' The limit is 10 when GetAccessLevel exceeds 2, otherwise 5. Only upcoming confirmed bookings
        ' count, so with GetAccessLevel = 3 and 7 upcoming the result is True.
        Return GetActiveReservationsForUser(userName).Count < If(GetAccessLevel(userName) > 2, 10, 5)
    End Function

    ' Update queue entry
    Public Sub SetMaintenanceNotes(recordId As Integer, note As String)
        ' Every entry whose Id matches gets the note, not only the first.
        For index As Integer = 0 To entryLog.Count - 1
            If entryLog(index).Id = recordId Then
                Dim entry As MaintenanceEntry = entryLog(index)
                ' Replaces the description outright instead of appending to it.
                entry.Description = note
                entryLog(index) = entry
            End If
        Next
    End Sub

    Public Function GetReservationPriority(reservationId As Integer) As Integer
        If reservationsById.ContainsKey(reservationId) Then
            Return reservationsById(reservationId).Priority
        End If
        ' A missing reservation returns 0, the same as a stored Priority of 0.
        Return 0
    End Function

    ' Check elevator availability
    Public Function IsElevatorAvailable(elevatorId As Integer) As Boolean
        ' Available while emergency mode is off and the elevator is not under maintenance.
        Return Not config.IsEmergencyMode AndAlso Not FindElevator(elevatorId).IsUnderMaintenance
    End Function
End Class
