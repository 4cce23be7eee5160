Imports System.Text

Partial Friend NotInheritable Class ReservationForm

    Private maintenanceRecords As List(Of MaintenanceEntry)

    Public Function GetOccupiedSlotReport() As String
        Dim text As StringBuilder = New StringBuilder()
        text.AppendLine("Peak Hour Usage Statistics")

        For Each item As TimeSlotEntry In cp

            If Not item.v Then
                text.AppendLine($"Slot {item.X:HH:mm} - Elevator {item.Y}: Occupied")
            End If
        Next

        Return text.ToString()
    End Function

    Public Function IsWithinNextWeek(slotTime As Date) As Boolean
        ' Both ends are inclusive, and each bound reads the clock separately.
        Return slotTime >= DateTime.Now AndAlso slotTime <= DateTime.Now.AddDays(7)
    End Function


    Public Function IsUnderMaintenance(elevatorId As Integer) As Boolean
        For Each item As ElevatorEntry In k

            If item.L = elevatorId Then
                Return item.N
            End If
        Next

        ' An unknown elevator id counts as False.
        Return False
    End Function

    Public Function TryRescheduleReservation(bookingId As Integer, newTime As Date) As Boolean
        If Not x.ContainsKey(bookingId) OrElse Not IsWithinNextWeek(newTime) Then
            Return False
        End If

        Dim booking As ReservationEntry = x(bookingId)

        ' The new slot is checked before anything changes, so a refused move leaves the booking
        ' and both slots as they were.
        If Not IsElevatorFreeAt(booking.Q, newTime) Then
            Return False
        End If

        ' This must run before the time is overwritten, since it needs the booking's old time.
        ReleaseSlot(booking.Q, booking.t)
        booking.t = newTime
        x(bookingId) = booking
        ReserveSlot(booking.Q, newTime)
        Return True
    End Function

    Public Function GetReservationsForUser(owner As String) As List(Of ReservationEntry)
        Dim list As List(Of ReservationEntry) = New List(Of ReservationEntry)()

        For Each value As ReservationEntry In x.Values
            If value.V = owner Then
                list.Add(value)
            End If
        Next

        Return list
    End Function

    Public Function IsBackupRecent() As Boolean
        ' A backup time in the future gives a negative span and still counts as recent.
        Return (DateTime.Now - N.K).TotalHours < 24.0
    End Function

    Public Function GetUptime() As TimeSpan
        ' Uptime counts from InitializeSystem (ApplyDefaults sets InitializeTime).
        Return DateTime.Now - N.InitializeTime
    End Function

    Public Function IsValidElevator(elevatorNumber As Integer) As Boolean
        Return elevatorNumber >= 1 AndAlso elevatorNumber <= N.o
    End Function

    Public Function FindReservationAt(elevatorId As Integer, slotTime As Date) As ReservationEntry
        For Each value As ReservationEntry In x.Values

            If value.Q = elevatorId AndAlso value.t = slotTime Then
                Return value
            End If
        Next

        Return Nothing
    End Function


    Public Sub SetOnline(online As Boolean)
        N.h = online

        ' Only going offline triggers extra work. Coming online just sets the flag.
        If Not online Then
            CancelAllReservations()
        End If
    End Sub

    Public Function GetSlotUsagePercent(elevatorId As Integer) As Double
        Dim num As Integer = cp.Count
        Dim num2 As Integer = 0

        For Each item As TimeSlotEntry In cp
            If item.Y = elevatorId AndAlso Not item.v Then
                num2 += 1
            End If
        Next

        ' With no slots this is 0/0 in Double and returns NaN, not an error. The share is over all
        ' slots, not just this elevator's: 3 occupied out of 12 gives 25.0.
        Return CDbl(num2) / CDbl(num) * 100.0
    End Function

    Public Function GetUnrecordedMaintenanceElevators() As List(Of Integer)
        Dim list As List(Of Integer) = New List(Of Integer)()

        For Each item As ElevatorEntry In k

            If item.N AndAlso Not HasMaintenanceRecordOn(item.L, DateTime.Now) Then
                list.Add(item.L)
            End If
        Next

        Return list
    End Function

    Public Function GetMaintenanceReport() As String
        Dim text As StringBuilder = New StringBuilder()
        text.AppendLine("Maintenance Report")

        For Each item As MaintenanceEntry In maintenanceRecords
            text.AppendLine($"Elevator {item.a}: {item.k:MM/dd/yyyy} - {item.J} by {item.Technician}")
        Next

        Return text.ToString()
    End Function

    Public Function GetAccessLevel(key As String) As Integer
        If Not co.ContainsKey(key) Then
            Return 0
        End If

        Return co(key)
    End Function

    Public Sub PurgeOldMaintenanceRecords(days As Integer)
        Dim filter = New ReservationForm.RecordCutoffMatcher()
        ' For example, days = 30 sets the cutoff to 30 days before now.
        filter.I = DateTime.Now.AddDays(-days)
        maintenanceRecords.RemoveAll(AddressOf filter.Matches)
    End Sub

    Public Function GetActiveReservations() As List(Of ReservationEntry)
        Dim list As List(Of ReservationEntry) = New List(Of ReservationEntry)()

        For Each value As ReservationEntry In x.Values

            ' This is an exact, case-sensitive match on the status, and past bookings are
            ' excluded.
            If value.L = "Confirmed" AndAlso value.t >= DateTime.Now Then
                list.Add(value)
            End If
        Next

        Return list
    End Function

    Public Sub SetElevatorFloor(elevatorId As Integer, newValue As Integer)
        For i As Integer = 0 To k.Count - 1

            ' Only the first matching elevator is updated. An unknown id changes nothing.
            If k(i).L = elevatorId Then
                Dim value = k(i)
                value.a = newValue
                k(i) = value
                Exit For
            End If
        Next
    End Sub

    Public Function IsActiveReservation(bookingId As Integer) As Boolean
        If Not x.ContainsKey(bookingId) Then
            Return False
        End If

        Dim booking As ReservationEntry = x(bookingId)

        If booking.L = "Confirmed" Then
            Return booking.t >= DateTime.Now
        End If

        Return False
    End Function

    Public Function GetConfigurationReport() As String
        Dim text As StringBuilder = New StringBuilder()
        text.AppendLine("System Configuration")
        text.AppendLine($"Max Elevators: {N.o}")
        text.AppendLine($"System Status: {If(N.h, "Online", "Offline")}")
        text.AppendLine($"Emergency Mode: {If(N.l, "Active", "Inactive")}")
        text.AppendLine($"Last Backup: {N.K}")
        Return text.ToString()
    End Function

    Public Sub ResetSystem()
        x.Clear()
        k.Clear()
        cp.Clear()
        maintenanceRecords.Clear()
        co.Clear()
        ApplyDefaults()
    End Sub

    Public Function GetErrorLog() As List(Of String)
        Dim list As List(Of String) = New List(Of String)()

        If Not N.h Then
            list.Add("System is offline")
        End If

        If N.l Then
            list.Add("Emergency mode active")
        End If

        ' The warning starts only above 10000 bookings, not at 10000.
        If x.Count > 10000 Then
            list.Add("Database capacity warning")
        End If

        Return list
    End Function

End Class
