' Keeps reservations in memory, keyed by id, alongside lists of elevators, time slots and
' maintenance entries and a table of access levels, and offers backup, restore, emergency,
' reporting and lookup operations over them. SaveBackup writes one comma-separated line per
' reservation in a fixed field order, and RestoreBackup reads that same order back, so the two
' must stay in step. DeclareEmergency adds a maintenance record, then turns on emergency mode,
' which cancels every reservation and releases each one's slot. Methods that change a reservation
' read the entry, edit it and store it back under its id. The shared config carries the emergency
' flag, the online flag and the last backup time.
Partial Friend NotInheritable Class ReservationForm

    Private reservationsById As Dictionary(Of Integer, ReservationEntry)
    Private elevators As List(Of ElevatorEntry)
    Private accessLevels As Dictionary(Of String, Integer)
    Private timeSlots As List(Of TimeSlotEntry)
    ''' <summary>
    ''' Maintenance entries searched by elevator id; HasMaintenanceRecordOn and
    ''' GetElevatorMaintenanceRecords read this list.
    ''' </summary>
    Private xRecords As List(Of MaintenanceEntry)
    Private lastUpdated As DateTime
    Private config As ElevatorTrafficSystem.SharedState.ReservationConfig

    Public Sub SaveBackup()
        Dim lines = New List(Of String)()

        For Each reservation In Me.reservationsById.Values
            lines.Add(String.Format("{0},{1},{2},{3},{4},{5},{6},{7}", reservation.Id, reservation.UserName, reservation.ElevatorId, reservation.Time, reservation.FromFloor, reservation.ToFloor, reservation.Priority, reservation.Status))
        Next

        ' Kept in the working directory, so that RestoreBackup can restore from these lines.
        System.IO.File.WriteAllLines("reservation_backup.txt", lines)
        ' The time is set only after WriteAllLines returns, so if the write throws, LastBackupTime
        ' keeps its earlier value.
        Me.config.LastBackupTime = DateTime.Now
    End Sub

    Public Sub RestoreBackup(lines As List(Of String))
        ' The store is emptied before any line is parsed, so a bad line partway through leaves
        ' only the entries read before it.
        Me.reservationsById.Clear()

        For Each line In lines
            ' Indexes 0 to 7 follow SaveBackup's order. A line with fewer than eight fields throws
            ' IndexOutOfRangeException, and a repeated id makes Add throw ArgumentException.
            Dim parts = line.Split(","c)
            ' Setting fields on a value that starts as Nothing only works if ReservationEntry is a
            ' structure.
            Dim reservation As ReservationEntry = Nothing
            reservation.Id = Integer.Parse(parts(0))
            reservation.UserName = parts(1)
            reservation.ElevatorId = Integer.Parse(parts(2))
            reservation.Time = DateTime.Parse(parts(3))
            reservation.FromFloor = Integer.Parse(parts(4))
            reservation.ToFloor = Integer.Parse(parts(5))
            reservation.Priority = Integer.Parse(parts(6))
            reservation.Status = parts(7)
            Me.reservationsById.Add(reservation.Id, reservation)
        Next
    End Sub

    Public Sub SetEmergencyMode(enabled As Boolean)
        Me.config.IsEmergencyMode = enabled
        ' Only enabling cancels anything. Passing False clears the flag but leaves cancelled
        ' reservations cancelled.
        Dim active = Me.config.IsEmergencyMode

        If active Then
            Me.CancelAllReservations()
        End If
    End Sub

    Public Sub CancelAllReservations()
        ' The loop writes into the dictionary, so it walks a snapshot of the keys to keep those
        ' writes from breaking the enumeration.
        For Each id In Me.reservationsById.Keys.ToList()
            Dim reservation = Me.reservationsById(id)
            reservation.Status = "Cancelled"
            ' Write the changed copy back. If ReservationEntry is a structure, the edit to the local would
            ' otherwise be lost.
            Me.reservationsById(id) = reservation
            ' This runs for every entry, including ones that were already cancelled.
            Me.ReleaseSlot(reservation.ElevatorId, reservation.Time)
        Next
    End Sub

    Public Function GetReservationStatus(id As Integer) As String
        Dim exists = Me.reservationsById.ContainsKey(id)

        If Not exists Then
            Return "Not Found"
        End If

        Return Me.reservationsById(id).Status
    End Function

    Public Function GetElevatorFloor(id As Integer) As Integer
        For Each item In Me.elevators
            Dim found = item.Id = id

            If found Then
                Return item.CurrentFloor
            End If
        Next

        ' An unknown elevator id gives 1, the same result as an elevator that is on floor 1.
        Return 1
    End Function

    Public Function GetPeriodUsageReport(fromDate As DateTime, toDate As DateTime) As String
        Dim report = New System.Text.StringBuilder()
        report.AppendLine("Elevator Usage Report")
        report.AppendLine(String.Format("Period: {0:MM/dd/yyyy} to {1:MM/dd/yyyy}", fromDate, toDate))

        For Each reservation In Me.reservationsById.Values
            ' Both ends are inclusive and compare full date-times. A toDate of 5 March at midnight
            ' leaves out a 5 March 09:00 reservation.
            Dim inPeriod = reservation.Time >= fromDate AndAlso reservation.Time <= toDate

            If inPeriod Then
                report.AppendLine(String.Format("Reservation {0}: Elevator {1}, ", reservation.Id, reservation.ElevatorId) & String.Format("From Floor {0} to {1}, Time: {2}", reservation.FromFloor, reservation.ToFloor, reservation.Time))
            End If
        Next

        Return report.ToString()
    End Function

    Public Function IsValidRoute(fromFloor As Integer, toFloor As Integer) As Boolean
        ' Both floors must be in 1 to 50 inclusive. Direction isn't checked, so (3, 3) and (40, 2)
        ' are both valid.
        Dim valid = fromFloor >= 1 AndAlso toFloor >= 1 AndAlso fromFloor <= 50 AndAlso toFloor <= 50
        Return valid
    End Function

    Public Function IsSystemOperational() As Boolean
        Dim emergencyOff = Not config.IsEmergencyMode

        ' The system counts as operational only when it is online and emergency mode is off. When
        ' it is offline, the result is False whatever the emergency flag says.
        If Me.config.IsOnline Then
            Return emergencyOff
        End If

        Return False
    End Function

    Public Function GetFreeSlotTimes(elevator As Integer, day As DateTime) As List(Of DateTime)
        Dim slots = New List(Of DateTime)()

        For Each slot In Me.timeSlots
            ' A slot with ElevatorId 0 matches every elevator.
            Dim matchesElevator = slot.ElevatorId = 0 OrElse slot.ElevatorId = elevator

            If matchesElevator Then
                Dim sameDay = slot.StartTime.Date = day.Date

                If sameDay AndAlso slot.IsAvailable Then
                    slots.Add(slot.StartTime)
                End If
            End If
        Next

        Return slots
    End Function

    Public Sub LogMessage(message As String)
        ' Each entry ends in CR LF. AppendAllText creates the file in the working directory if it
        ' is missing.
        System.IO.File.AppendAllText("system_log.txt", String.Format("{0}: {1}", DateTime.Now, message) & ControlChars.Cr & ControlChars.Lf)
    End Sub

    Public Function HasMaintenanceRecordOn(elevator As Integer, day As DateTime) As Boolean

        For Each record In Me.xRecords
            Dim found = record.ElevatorId = elevator AndAlso record.ServiceDate.Date = day.Date

            If found Then
                Return True
            End If
        Next

        Return False
    End Function

    Public Function GetReservationCount() As Integer
        Return Me.reservationsById.Count
    End Function

    Public Sub PurgeOldReservations(days As Integer)
        ' With days = 30 at 10 April 12:00, the cutoff is 11 March 12:00, and only entries
        ' strictly earlier are removed. A negative days moves the cutoff into the future.
        Dim cutoff = DateTime.Now.AddDays(-days)

        For Each id In Me.reservationsById.Keys.ToList()

            If Me.reservationsById(id).Time < cutoff Then
                Me.reservationsById.Remove(id)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the user if new, otherwise overwrites the level.
    ''' </summary>
    Public Sub SetAccessLevel(userName As String, value As Integer)
        Dim exists = Me.accessLevels.ContainsKey(userName)

        If exists Then
            Me.accessLevels(userName) = value
        Else
            Me.accessLevels.Add(userName, value)
        End If
    End Sub

    Public Function GetElevatorMaintenanceRecords(elevator As Integer) As List(Of MaintenanceEntry)
        Dim result = New List(Of MaintenanceEntry)()

        For Each record In Me.xRecords
            Dim matches = record.ElevatorId = elevator

            If matches Then
                result.Add(record)
            End If
        Next

        Return result
    End Function

    Public Function GetRemainingCapacity(elevator As Integer) As Integer
        ' Capacity is a fixed 10. Every reservation on this elevator with a time later than 15
        ' minutes ago is counted, whatever its status, so 12 such entries return -2.
        Dim capacity = 10
        Dim count = 0

        For Each reservation In Me.reservationsById.Values
            Dim matches = reservation.ElevatorId = elevator

            If matches AndAlso reservation.Time > DateTime.Now.AddMinutes(-15) Then
                count += 1
            End If
        Next

        Return capacity - count
    End Function

    Public Sub DeclareEmergency(elevator As Integer, reason As String)
        ' The record is added before emergency mode cancels the reservations.
        Me.AddMaintenanceRecord(elevator, DateTime.Now, reason, "Emergency Team")
        Me.SetEmergencyMode(True)
    End Sub

    Public Function GetConfirmationMessage(id As Integer) As String
        Dim exists = Me.reservationsById.ContainsKey(id)

        If Not exists Then
            Return "Reservation not found"
        End If

        Dim reservation = Me.reservationsById(id)
        ' The message is built from the stored fields whatever the status, so a cancelled
        ' reservation still gets a "Confirmed" text.
        Return String.Format("Reservation Confirmed: ID {0}, Elevator {1}, ", reservation.Id, reservation.ElevatorId) & String.Format("Time: {0}, From Floor {1} to {2}", reservation.Time, reservation.FromFloor, reservation.ToFloor)
    End Function

    Public Function HasConfirmedReservationAt(elevator As Integer, time As DateTime) As Boolean

        For Each reservation In Me.reservationsById.Values
            Dim matches = reservation.ElevatorId = elevator

            ' The time must match exactly, down to the tick, and the status must be exactly
            ' "Confirmed" (case-sensitive).
            If matches AndAlso reservation.Time = time AndAlso reservation.Status = "Confirmed" Then
                Return True
            End If
        Next

        Return False
    End Function

    Public Sub SetReservationPriority(id As Integer, value As Integer)
        Dim exists = Me.reservationsById.ContainsKey(id)

        ' An unknown id is ignored and gives no signal.
        If exists Then
            Dim reservation = Me.reservationsById(id)
            reservation.Priority = value
            ' The edited copy is written back under the same id, as in CancelAllReservations.
            Me.reservationsById(id) = reservation
        End If
    End Sub
End Class
