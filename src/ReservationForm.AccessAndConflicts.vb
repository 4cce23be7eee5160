' Answers queries about reservations, elevators, users and maintenance logs, and makes a few small
' in-place edits. Counts and conflict checks loop over reservationsById.Values, and several
' methods reuse CountConfirmedReservations or HasConflictingReservation instead of looping
' themselves. Several methods compare Status against the literal "Confirmed", so renaming that
' status means changing each of them. Edits look up a record, change a local copy and write it
' back into its collection. Rescheduling checks the new slot, releases the old one, stores the new
' time and then reserves the new slot, in that order.
Imports System.IO
Imports System.Text
Partial Friend NotInheritable Class ReservationForm

    ''' <summary>
    ''' GetMaintenanceLogReport and HasMalfunction both enumerate this list directly, so it must be
    ''' assigned before either runs, or they throw NullReferenceException.
    ''' </summary>
    Private maintenanceLogs As List(Of MaintenanceEntry)

    ''' <summary>
    ''' The limit is a fixed 50 confirmed bookings per elevator. With 49 this returns True and with
    ''' 50 it returns False, while bookings with any other status never count.
    ''' </summary>
    Public Function CanTakeMoreBookings(elevatorId As Integer) As Boolean
        Dim count = Me.CountConfirmedReservations(elevatorId)
        Return count < 50
    End Function

    Public Function HasConfirmedReservations(elevatorId As Integer) As Boolean
        Dim count = Me.CountConfirmedReservations(elevatorId)
        Return count > 0
    End Function

    ''' <summary>
    ''' ContainsKey is checked first so the indexer cannot throw KeyNotFoundException. An unknown
    ''' user and a user with level 0 or below both get False.
    ''' </summary>
    Public Function HasAccess(username As String) As Boolean
        Dim exists = Me.accessLevels.ContainsKey(username)
        If Not exists Then Return False
        Dim level = Me.accessLevels(username)
        Return level > 0
    End Function

    ''' <summary>
    ''' The level is printed as stored, so a known user with level 0 gets "User x: Access Level 0"
    ''' rather than the not-found text.
    ''' </summary>
    Public Function GetAccessLevelText(username As String) As String
        If Not Me.accessLevels.ContainsKey(username) Then Return "User not found"
        Dim level = Me.accessLevels(username)
        Return $"User {username}: Access Level {level}"
    End Function

    ''' <summary>
    ''' The checks run in order and the first failure returns False, so IsSystemOperational is reached only when
    ''' all four pass.
    ''' </summary>
    Public Function IsReservationRequestValid(reservationId As String, elevatorId As Integer, startTime As DateTime, userLevel As Integer, requiredLevel As Integer) As Boolean
        If Not Me.HasMinimumLength(reservationId) Then Return False
        If Not Me.IsValidElevator(elevatorId) Then Return False
        If Not Me.IsWithinNextWeek(startTime) Then Return False
        ' Levels compare as plain integers: userLevel 2 against requiredLevel 3 fails, and 3
        ' against 3 passes on to the system check.
        If userLevel < requiredLevel Then Return False
        Return Me.IsSystemOperational()
    End Function

    ''' <summary>
    ''' This returns at the first confirmed match, so at most one pass is made over all
    ''' reservations. Here reservationId is an Integer, unlike the String id that
    ''' IsReservationRequestValid takes.
    ''' </summary>
    Public Function HasConflictingReservation(elevatorId As Integer, startTime As DateTime, reservationId As Integer) As Boolean
        For Each item In Me.reservationsById.Values
            ' DateTime equality compares exact ticks, so bookings that overlap but start at
            ' different times do not match. The reservation itself is never its own conflict.
            If item.ElevatorId = elevatorId AndAlso item.Time = startTime AndAlso item.Id <> reservationId Then
                ' A same-slot booking counts only when it is itself Confirmed, so one with any
                ' other status is not a conflict.
                If item.Status = "Confirmed" Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    Public Function GetMaintenanceLogReport() As String
        Dim sb = New StringBuilder()
        sb.AppendLine("System Maintenance Report")

        ' Entries are written in list order, one line each. An empty list leaves only the header
        ' line.
        For Each log As MaintenanceEntry In Me.maintenanceLogs
            sb.AppendLine($"Log ID: {log.Id}, Elevator: {log.ElevatorId}, Date: {log.ServiceDate}, Description: {log.Description}")
        Next

        Return sb.ToString()
    End Function

    Public Function CountConfirmedReservations(elevatorId As Integer) As Integer
        Dim count = 0

        ' Every Confirmed booking for the elevator is counted whatever its Time, so past bookings
        ' still count toward the limit in CanTakeMoreBookings.
        For Each item In Me.reservationsById.Values
            If item.ElevatorId = elevatorId Then
                Dim status As String = item.Status
                Dim isConfirmed As Boolean = (status = "Confirmed")
                If isConfirmed Then
                    count += 1
                End If
            End If
        Next

        Return count
    End Function

    Public Function IsBackupCurrent() As Boolean
        ' DateTime.Now is local time, so LastBackupTime must also be local for this difference to
        ' mean elapsed hours. A LastBackupTime in the future gives a negative span and still
        ' counts as current.
        Dim elapsed = DateTime.Now - Me.config.LastBackupTime
        ' This is True only if the last backup was under 24 hours ago. config.LastBackupTime is set by PerformBackup.
        Return elapsed.TotalHours < 24
    End Function

    Public Function HasSpareCapacity() As Boolean
        ' Capacity scales with config.ElevatorCount. With 4 elevators, the limit is fewer than 200 active reservations.
        Return Me.GetActiveReservations().Count < Me.config.ElevatorCount * 50
    End Function

    Public Function GetReservationCountText(elevatorId As Integer) As String
        ' The figure labelled active is the confirmed count, so only Confirmed entries for this
        ' elevator are included.
        Dim count = Me.CountConfirmedReservations(elevatorId)

        Return $"Elevator {elevatorId}: {count} active reservations"

    End Function

    Public Function HasMalfunction() As Boolean

        ' The description must match the whole string exactly, so "Malfunction in door" does not
        ' count. An empty list gives False.
        Return Me.maintenanceLogs.Any(Function(log) log.Description = "Malfunction")
    End Function

    Public Function GetElevatorStatusReport() As String
        Dim sb = New StringBuilder()
        sb.AppendLine("Elevator Status Report")
        For Each elevator In Me.elevators
            sb.AppendLine($"Elevator {elevator.Id}: Floor {elevator.CurrentFloor}, Maintenance: {If((elevator.IsUnderMaintenance = True), "Yes", "No")}")
        Next
        Return sb.ToString()
    End Function

    Public Function GetUserReservationReport(username As String) As String
        Dim sb = New StringBuilder()
        sb.AppendLine($"Reservation Report for User: {username}")

        For Each item In Me.GetActiveReservationsForUser(username)
            sb.AppendLine($"ID: {item.Id}, Elevator: {item.ElevatorId}, Time: {item.Time}, Status: {item.Status}")
        Next
        Return sb.ToString()
    End Function

    Public Function GetReservationStatistics() As String
        Dim sb = New StringBuilder()
        sb.AppendLine("Reservation Statistics")
        ' Total counts every entry whatever its status. Active is the size of
        ' GetActiveReservations, so the two differ by the entries that method leaves out.
        sb.AppendLine($"Total: {Me.reservationsById.Count}")
        sb.AppendLine($"Active: {Me.GetActiveReservations().Count}")

        Return sb.ToString()
    End Function

    Public Function GetReservationSummary() As String
        Dim sb = New StringBuilder()
        sb.AppendLine("Reservation Summary")
        For Each reservation In Me.GetActiveReservations()
            sb.AppendLine($"ID: {reservation.Id}, Elevator: {reservation.ElevatorId}, Time: {reservation.Time}")
        Next
        Return sb.ToString()
    End Function

    Public Function GetActivityLog() As String
        Dim sb = New StringBuilder()
        sb.AppendLine("System Activity Log")
        ' The relative file name resolves against the process's current directory. A missing file
        ' leaves only the header, but ReadAllText can still throw if the file exists and cannot be
        ' read.
        If File.Exists("system_log.txt") Then
            sb.AppendLine(File.ReadAllText("system_log.txt"))
        End If
        Return sb.ToString()
    End Function

    Public Function OwnsReservation(username As String, reservationId As Integer) As Boolean
        If Me.reservationsById.ContainsKey(reservationId) Then
            ' An unknown id gives False rather than throwing, and the name must match exactly.
            Return Me.reservationsById(reservationId).UserName = username
        End If
        Return False
    End Function

    Public Function GetElevatorMaintenanceCount(value As Integer) As Integer
        Return Me.GetElevatorMaintenanceRecords(value).Count
    End Function

    Public Sub SetReservationUser(reservationId As Integer, username As String)
        ' An unknown id, or a name that fails HasMinimumLength, is ignored without any signal to
        ' the caller.
        If Not Me.reservationsById.ContainsKey(reservationId) Then Return

        Dim isValid As Boolean = Me.HasMinimumLength(username)
        If Not isValid Then Return
        Dim r = Me.reservationsById(reservationId)
        r.UserName = username
        ' The changed copy is written back, so the change holds even if ReservationEntry is a value type.
        Me.reservationsById(reservationId) = r
    End Sub

    Public Function GetReservationTime(reservationId As Integer) As DateTime
        If Me.reservationsById.ContainsKey(reservationId) Then
            Return Me.reservationsById(reservationId).Time
        Else
            ' DateTime.MinValue stands in for a missing reservation, so callers must test for it
            ' before treating the result as a real time.
            Return DateTime.MinValue
        End If
    End Function

    Public Function IsReservationConfirmed(reservationId As Integer) As Boolean
        If Me.reservationsById.ContainsKey(reservationId) Then
            Return Me.reservationsById(reservationId).Status = "Confirmed"
        End If
        Return False
    End Function

    Public Sub PerformBackup()
        Me.SaveBackup()
        Me.LogMessage("System backup completed")
    End Sub

    Public Sub SwitchEmergencyMode(enabled As Boolean)
        Me.config.IsEmergencyMode = enabled
        ' Enabling also runs CancelAllReservations. Disabling only clears the flag.
        If enabled Then
            Me.CancelAllReservations()
        End If
    End Sub

    Public Sub ChangePassword(username As String, newPassword As String)
        If Not Me.users.ContainsKey(username) Then Return
        ' The password is stored exactly as given, replacing the old value. Unknown users are
        ' ignored and nothing is logged for them, and the log line names the user but not the
        ' password.
        Me.users(username) = newPassword
        Me.LogMessage($"Credentials updated for user {username}")
    End Sub

    Public Function GetErrorCount() As Integer
        Return Me.GetErrorLog().Count
    End Function

    Public Function HasReservationWithPriority(elevatorId As Integer, startTime As DateTime, priority As Integer) As Boolean
        For Each item In Me.reservationsById.Values
            ' The time match is the same as in HasConflictingReservation, but the status is not
            ' checked and the caller's own booking is not excluded.
            If item.ElevatorId = elevatorId AndAlso item.Time = startTime Then
                ' This matches on the Priority field, not on the booking status.
                If item.Priority = priority Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Public Sub SetUnderMaintenance(elevatorId As Integer, underMaintenance As Boolean)
        For index = 0 To Me.elevators.Count - 1
            ' Exit For means only the first elevator with this Id is changed. An unknown id leaves
            ' the list untouched.
            If Me.elevators(index).Id = elevatorId Then
                Dim elevator = Me.elevators(index)
                elevator.IsUnderMaintenance = underMaintenance
                ' The changed copy is stored back at the same index, so the update reaches the
                ' list even if the element type is a structure.
                Me.elevators(index) = elevator
                Exit For
            End If
        Next
    End Sub

    Public Function FindAllConflicts() As List(Of Integer)
        Dim conflicts = New List(Of Integer)()
        For Each item In Me.reservationsById.Values
            ' Every reservation is checked against all others, so the cost grows with the square
            ' of the count. Two Confirmed bookings on elevator 1 at 09:00 both appear. A
            ' non-Confirmed booking in that slot appears too, because only the other entry's
            ' status is tested.
            Dim hasConflict As Boolean = Me.HasConflictingReservation(item.ElevatorId, item.Time, item.Id)
            If hasConflict Then
                conflicts.Add(item.Id)
            End If
        Next
        Return conflicts
    End Function

    Public Function GetConflictReport() As String
        Dim sb = New StringBuilder()
        sb.AppendLine("Reservation Conflict Report")
        For Each reservationId In Me.FindAllConflicts()
            sb.AppendLine($"Conflict found for Reservation ID: {reservationId}")
        Next
        Return sb.ToString()
    End Function

    Public Sub RescheduleReservation(reservationId As Integer, newStartTime As DateTime)
        ' Nothing changes, and nothing is reported, if the id is unknown, the new time fails
        ' IsWithinNextWeek, or IsElevatorFreeAt refuses the new slot.
        If Not Me.reservationsById.ContainsKey(reservationId) Then Return
        Dim isWithinWeek As Boolean = Me.IsWithinNextWeek(newStartTime)
        If Not isWithinWeek Then Return

        Dim r = Me.reservationsById(reservationId)
        If Not Me.IsElevatorFreeAt(r.ElevatorId, newStartTime) Then Return
        ' This releases the old slot using r.Time, so it has to run before r.Time is overwritten below.
        Me.ReleaseSlot(r.ElevatorId, r.Time)

        r.Time = newStartTime
        Me.reservationsById(reservationId) = r
        ' The new slot is reserved only after the stored time is updated, so the slot bookkeeping
        ' and reservationsById agree once this returns.
        Me.ReserveSlot(r.ElevatorId, newStartTime)
    End Sub
End Class
