' Reads and updates the form's shared state: reservations keyed by booking id, time slots,
' elevators, maintenance records, access levels and a config object. Reports are built line by
' line with StringBuilder. Time checks compare against DateTime.Now at the moment of each call, so
' the same data can give different answers later. TryRescheduleReservation validates the booking
' before touching any slot, and ResetSystem empties every collection before ApplyDefaults runs.
Imports System.Text

Partial Friend NotInheritable Class ReservationForm

    ''' <summary>
    ''' Listed by GetMaintenanceReport, trimmed by PurgeOldMaintenanceRecords and emptied by
    ''' ResetSystem.
    ''' </summary>
    Private maintenanceRecords As List(Of MaintenanceEntry)

    Public Function GetOccupiedSlotReport() As String
        Dim text As StringBuilder = New StringBuilder()
        text.AppendLine("Peak Hour Usage Statistics")

        ' Only slots with IsAvailable false get a line, in timeSlots order; with none occupied the
        ' result is just the heading.
        For Each item As TimeSlotEntry In timeSlots

            If Not item.IsAvailable Then
                text.AppendLine($"Slot {item.StartTime:HH:mm} - Elevator {item.ElevatorId}: Occupied")
            End If
        Next

        Return text.ToString()
    End Function

    Public Function IsWithinNextWeek(slotTime As Date) As Boolean
        ' Both ends are inclusive and past times are rejected; Now is read twice, so the two
        ' bounds can differ by a few ticks.
        Return slotTime >= DateTime.Now AndAlso slotTime <= DateTime.Now.AddDays(7)
    End Function


    Public Function IsUnderMaintenance(elevatorId As Integer) As Boolean
        ' The first matching id decides; an unknown id returns False, the same as an elevator in
        ' service.
        For Each item As ElevatorEntry In elevators

            If item.Id = elevatorId Then
                Return item.IsUnderMaintenance
            End If
        Next

        Return False
    End Function

    Public Function TryRescheduleReservation(bookingId As Integer, newTime As Date) As Boolean
        ' An unknown id or a time outside the seven-day window fails before any slot or booking
        ' changes.
        If Not reservationsById.ContainsKey(bookingId) OrElse Not IsWithinNextWeek(newTime) Then
            Return False
        End If

        Dim booking As ReservationEntry = reservationsById(bookingId)

        If Not IsElevatorFreeAt(booking.ElevatorId, newTime) Then
            Return False
        End If

        ReleaseSlot(booking.ElevatorId, booking.Time)
        booking.Time = newTime
        ' The booking is stored back so the dictionary holds the new time even if ReservationEntry
        ' is a value type and the local is a copy.
        reservationsById(bookingId) = booking
        ReserveSlot(booking.ElevatorId, newTime)
        Return True
    End Function

    Public Function GetReservationsForUser(owner As String) As List(Of ReservationEntry)
        Dim list As List(Of ReservationEntry) = New List(Of ReservationEntry)()

        ' Matches the owner name exactly and returns entries in dictionary enumeration order.
        For Each value As ReservationEntry In reservationsById.Values
            If value.UserName = owner Then
                list.Add(value)
            End If
        Next

        Return list
    End Function

    Public Function IsBackupRecent() As Boolean
        ' The check is strictly under 24 hours, so a backup exactly 24 hours old counts as not
        ' recent.
        Return (DateTime.Now - config.LastBackupTime).TotalHours < 24.0
    End Function

    Public Function GetUptime() As TimeSpan
        ' Uptime counts from InitializeSystem (ApplyDefaults sets InitializeTime).
        Return DateTime.Now - config.InitializeTime
    End Function

    Public Function IsValidElevator(elevatorNumber As Integer) As Boolean
        ' Numbers are 1-based: with ElevatorCount 4, the numbers 1 to 4 pass and 0 and 5 fail.
        Return elevatorNumber >= 1 AndAlso elevatorNumber <= config.ElevatorCount
    End Function

    Public Function FindReservationAt(elevatorId As Integer, slotTime As Date) As ReservationEntry
        ' Returns the first exact time match, or Nothing, which the caller must check.
        For Each value As ReservationEntry In reservationsById.Values

            If value.ElevatorId = elevatorId AndAlso value.Time = slotTime Then
                Return value
            End If
        Next

        Return Nothing
    End Function


    Public Sub SetOnline(online As Boolean)
        config.IsOnline = online

        ' Going offline cancels every reservation, and going back online restores none of them.
        If Not online Then
            CancelAllReservations()
        End If
    End Sub

    Public Function GetSlotUsagePercent(elevatorId As Integer) As Double
        Dim slotCount As Integer = timeSlots.Count
        Dim occupiedCount As Integer = 0

        For Each item As TimeSlotEntry In timeSlots
            If item.ElevatorId = elevatorId AndAlso Not item.IsAvailable Then
                occupiedCount += 1
            End If
        Next

        ' The divisor is the slot count across all elevators: 3 occupied out of 30 total gives 10.
        ' An empty timeSlots gives 0/0, which is NaN in Double division.
        Return CDbl(occupiedCount) / CDbl(slotCount) * 100.0
    End Function

    Public Function GetUnrecordedMaintenanceElevators() As List(Of Integer)
        Dim list As List(Of Integer) = New List(Of Integer)()

        For Each item As ElevatorEntry In elevators

            ' The day checked is today, taken from DateTime.Now.
            If item.IsUnderMaintenance AndAlso Not HasMaintenanceRecordOn(item.Id, DateTime.Now) Then
                list.Add(item.Id)
            End If
        Next

        Return list
    End Function

    Public Function GetMaintenanceReport() As String
        Dim text As StringBuilder = New StringBuilder()
        text.AppendLine("Maintenance Report")

        For Each item As MaintenanceEntry In maintenanceRecords
            text.AppendLine($"Elevator {item.ElevatorId}: {item.ServiceDate:MM/dd/yyyy} - {item.Description} by {item.Technician}")
        Next

        Return text.ToString()
    End Function

    Public Function GetAccessLevel(userName As String) As Integer
        If Not accessLevels.ContainsKey(userName) Then
            Return 0
        End If

        Return accessLevels(userName)
    End Function

    Public Sub PurgeOldMaintenanceRecords(days As Integer)
        Dim filter = New ReservationForm.RecordCutoffMatcher()
        ' Days are subtracted from now: with 30, the cutoff is 30 days ago.
        ' RecordCutoffMatcher.Matches decides which records are removed.
        filter.Cutoff = DateTime.Now.AddDays(-days)
        maintenanceRecords.RemoveAll(AddressOf filter.Matches)
    End Sub

    Public Function GetActiveReservations() As List(Of ReservationEntry)
        Dim list As List(Of ReservationEntry) = New List(Of ReservationEntry)()

        For Each value As ReservationEntry In reservationsById.Values

            ' The rule is Confirmed and not yet past, the same test IsActiveReservation applies to
            ' a single booking.
            If value.Status = "Confirmed" AndAlso value.Time >= DateTime.Now Then
                list.Add(value)
            End If
        Next

        Return list
    End Function

    Public Sub SetElevatorFloor(elevatorId As Integer, floor As Integer)
        For index As Integer = 0 To elevators.Count - 1

            If elevators(index).Id = elevatorId Then
                ' Copies the entry, changes it and writes it back at the same index. Only the
                ' first match changes, and an unknown id changes nothing.
                Dim value = elevators(index)
                value.CurrentFloor = floor
                elevators(index) = value
                Exit For
            End If
        Next
    End Sub

    Public Function IsActiveReservation(bookingId As Integer) As Boolean
        If Not reservationsById.ContainsKey(bookingId) Then
            Return False
        End If

        Dim booking As ReservationEntry = reservationsById(bookingId)

        ' Any status other than Confirmed is never active, whatever the time.
        If booking.Status = "Confirmed" Then
            Return booking.Time >= DateTime.Now
        End If

        Return False
    End Function

    Public Function GetConfigurationReport() As String
        Dim text As StringBuilder = New StringBuilder()
        text.AppendLine("System Configuration")
        text.AppendLine($"Max Elevators: {config.ElevatorCount}")
        text.AppendLine($"System Status: {If(config.IsOnline, "Online", "Offline")}")
        text.AppendLine($"Emergency Mode: {If(config.IsEmergencyMode, "Active", "Inactive")}")
        text.AppendLine($"Last Backup: {config.LastBackupTime}")
        Return text.ToString()
    End Function

    Public Sub ResetSystem()
        ' All collections are cleared first, so ApplyDefaults starts from empty state.
        reservationsById.Clear()
        elevators.Clear()
        timeSlots.Clear()
        maintenanceRecords.Clear()
        accessLevels.Clear()
        ApplyDefaults()
    End Sub

    Public Function GetErrorLog() As List(Of String)
        Dim list As List(Of String) = New List(Of String)()

        If Not config.IsOnline Then
            list.Add("System is offline")
        End If

        If config.IsEmergencyMode Then
            list.Add("Emergency mode active")
        End If

        ' The warning starts above 10,000 entries; exactly 10,000 adds nothing.
        If reservationsById.Count > 10000 Then
            list.Add("Database capacity warning")
        End If

        Return list
    End Function

End Class
