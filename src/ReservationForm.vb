' Keeps an in-memory elevator reservation system made of a few elevators, a day's grid of
' 15-minute slots, reservations keyed by ID and one shared list of maintenance records.
' InitializeSystem must run first: it creates the collections, points the other partial-class
' names at the same objects, and then ApplyDefaults fills in the configuration, elevators and
' slots. A booking needs a prior Login and passes BookReservation's gate and conflict checks
' before it is stored. SetFloorAndReserveSlot then moves the elevator to the reservation's
' destination floor and claims the matching slot. CancelReservation gives the slot back, and
' maintenance records take an elevator out of service.
Partial Friend NotInheritable Class ReservationForm
    ''' <summary>
    ''' Created once with the form, and InitializeSystem does not replace it, so ApplyDefaults
    ''' resets its fields in place and the config alias shares this same object.
    ''' </summary>
    Private clinicConfig As New ElevatorTrafficSystem.SharedState.ReservationConfig ' Configuration

    ''' <summary>
    ''' Maps a user name to the integer that GetUserPriority returns as a reservation's priority.
    ''' </summary>
    Private doctorIdByName As New Dictionary(Of String, Integer)

    ' Timeblock generation
    Private timeBlocks As New List(Of ElevatorEntry)
    ''' <summary>
    ''' The day's bookable 15-minute slots. A slot with ElevatorId 0 is unclaimed; otherwise it
    ''' belongs to that elevator.
    ''' </summary>
    Private appointmentSlots As New List(Of TimeSlotEntry)

    ' Appointment storage
    Private appointments As New List(Of MaintenanceEntry)
    ''' <summary>
    ''' Empty means nobody is logged in, which makes BookReservation return -1. Login sets it and
    ''' ApplyDefaults clears it.
    ''' </summary>
    Private currentUser As String

    Sub InitializeSystem()
        ' Initialize the reservations dictionary and related structures
        reservationsById = New Dictionary(Of Integer, ReservationEntry)
        timeBlocks = New List(Of ElevatorEntry)
        doctorIdByName = New Dictionary(Of String, Integer)

        ' Initialize timeblock and slot containers to avoid NullReference
        appointmentSlots = New List(Of TimeSlotEntry)

        ' Initialize appointments container
        appointments = New List(Of MaintenanceEntry)

        ' The other parts keep the same collections and configuration under their own names.
        elevators = timeBlocks
        ' Only references are copied, so reassigning one of these fields later with a new object
        ' would leave the matching name pointing at the old one.
        accessLevels = doctorIdByName
        timeSlots = appointmentSlots
        ' xRecords, maintenanceRecords, entryLog and maintenanceLogs all point at the one
        ' appointments list, so a record added through any of them is seen by all of them,
        ' including by AddMaintenanceRecord's ID count.
        xRecords = appointments
        maintenanceRecords = appointments
        entryLog = appointments
        maintenanceLogs = appointments
        config = clinicConfig

        ' Runs after the lists are freshly created, so generation starts from empty lists and
        ' yields exactly 4 elevators and 32 slots.
        ApplyDefaults()
    End Sub

    Public Sub ApplyDefaults()
        currentUser = ""
        clinicConfig.IsOnline = True
        clinicConfig.InitializeTime = Date.Now
        ' GenerateElevatorsAndSlots creates this many elevators, so elevators 1 to 4 are created.
        clinicConfig.ElevatorCount = 4
        clinicConfig.IsEmergencyMode = False
        ' Reservation IDs start at 1000.
        clinicConfig.NextReservationId = 1000

        ' Generation appends to the lists, so its callers (InitializeSystem, ResetSystem) recreate or
        ' clear them first.
        GenerateElevatorsAndSlots()

    End Sub

    Public Sub GenerateElevatorsAndSlots()
        GenerateElevators()
        GenerateTimeSlots()
    End Sub

    Public Sub GenerateElevators()
        ' IDs run from 1 to ElevatorCount, each elevator is open 06:00 to 22:00 today and starts
        ' on floor 1, and a count of 0 or less creates none.
        For elevatorNumber As Integer = 1 To clinicConfig.ElevatorCount
            Dim elevator As New ElevatorEntry
            elevator.Id = elevatorNumber
            elevator.StartTime = Date.Today.AddHours(6)
            elevator.EndTime = Date.Today.AddHours(22)
            elevator.IsUnderMaintenance = False
            elevator.CurrentFloor = 1
            timeBlocks.Add(elevator)
        Next
    End Sub

    Public Sub GenerateTimeSlots()
        ' Taken once, so every slot lies on the date of generation, and a reservation for any
        ' other date never falls inside a slot.
        Dim today As Date = Date.Today

        ' Morning slots
        For hour As Integer = 7 To 10
            ' Hours 7 to 10 with minutes 0, 15, 30 and 45 give 16 slots starting 07:00 to 10:45,
            ' and the last one ends at 11:00.
            For minute As Integer = 0 To 59 Step 15
                Dim slot As New TimeSlotEntry
                slot.StartTime = today.AddHours(hour).AddMinutes(minute)
                slot.EndTime = slot.StartTime.AddMinutes(15)
                slot.IsAvailable = True
                slot.ElevatorId = 0
                appointmentSlots.Add(slot)
            Next
        Next

        ' Evening slots
        For eveningHour As Integer = 17 To 20
            ' Hours 17 to 20 give 16 more slots starting 17:00 to 20:45 and ending at 21:00, which
            ' makes 32 in all, and ElevatorId 0 leaves each one unclaimed.
            For eveningMinute As Integer = 0 To 59 Step 15
                Dim eveningSlot As New TimeSlotEntry
                eveningSlot.StartTime = today.AddHours(eveningHour).AddMinutes(eveningMinute)
                eveningSlot.EndTime = eveningSlot.StartTime.AddMinutes(15)
                eveningSlot.IsAvailable = True
                eveningSlot.ElevatorId = 0
                appointmentSlots.Add(eveningSlot)
            Next
        Next
    End Sub

    ' User credentials (username -> password); ChangePassword changes a known user's password.
    Private ReadOnly users As New Dictionary(Of String, String) From {
        {"admin", "<ADMIN_PASSWORD>"},
        {"user1", "<USER1_PASSWORD>"},
        {"manager", "<MANAGER_PASSWORD>"}}

    ''' <summary>
    ''' The dictionary's default comparer is ordinal and case-sensitive, so "Admin" does not match
    ''' "admin", and a Nothing username makes ContainsKey throw. A failed attempt leaves any earlier
    ''' currentUser in place.
    ''' </summary>
    Public Function Login(username As String, password As String) As Boolean
        If users.ContainsKey(username) Then
            If users(username) = password Then
                currentUser = username
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Both ends are inclusive, so 07:15 and 11:00 count as inside a slot while 11:01 and 12:00 do
    ''' not, and an empty slot list gives False.
    ''' </summary>
    Public Function IsWithinSlot(time As Date) As Boolean
        For Each slot As TimeSlotEntry In appointmentSlots
            If time >= slot.StartTime AndAlso time <= slot.EndTime Then
                Return True
            End If
        Next

        Return False
    End Function

    Public Function BookReservation(userName As String, elevatorId As Integer, reservationTime As Date, fromFloor As Integer, toFloor As Integer) As Integer
        ' Returns -1 when offline, in emergency mode or with nobody logged in. The userName
        ' argument need not match the logged-in user.
        If Not clinicConfig.IsOnline Or clinicConfig.IsEmergencyMode Or currentUser = "" Then
            Return -1
        End If

        ' The conflict check runs only for times inside a slot, so a time such as 12:00 is booked
        ' without it, and a clash inside a slot returns -2.
        If IsWithinSlot(reservationTime) AndAlso Not IsElevatorFreeAt(elevatorId, reservationTime) Then
            Return -2
        End If

        Dim reservation As New ReservationEntry
        reservation.Id = clinicConfig.NextReservationId
        reservation.UserName = userName
        reservation.ElevatorId = elevatorId
        reservation.Time = reservationTime
        reservation.FromFloor = fromFloor
        reservation.ToFloor = toFloor
        reservation.Priority = GetUserPriority(userName)
        reservation.Status = "Confirmed"
        ' The reservation ID is the dictionary key, and Add throws on a duplicate key, so the
        ' counter only advances after the entry is stored.
        reservationsById.Add(clinicConfig.NextReservationId, reservation)
        clinicConfig.NextReservationId += 1

        ' This must follow the Add above, because the elevator's new floor is read back from the
        ' stored reservation.
        SetFloorAndReserveSlot(elevatorId, reservationTime)
        Return reservation.Id
    End Function

    ''' <summary>
    ''' A time is taken for an elevator when a confirmed reservation has exactly that time, or when
    ''' a slot that elevator claimed starts exactly then. The comparison is exact, so 07:05 never
    ''' collides with a 07:00 booking.
    ''' </summary>
    Public Function IsElevatorFreeAt(elevatorId As Integer, time As Date) As Boolean
        For Each reservation As ReservationEntry In reservationsById.Values
            If reservation.ElevatorId = elevatorId AndAlso reservation.Time = time AndAlso reservation.Status = "Confirmed" Then
                Return False
            End If
        Next

        For Each slot As TimeSlotEntry In appointmentSlots
            If slot.ElevatorId = elevatorId AndAlso slot.StartTime = time AndAlso Not slot.IsAvailable Then
                Return False
            End If
        Next

        Return True
    End Function

    Public Function GetUserPriority(userName As String) As Integer
        If doctorIdByName.ContainsKey(userName) Then
            Return doctorIdByName(userName)
        Else
            ' Names that are not known all get priority 1.
            Return 1
        End If
    End Function

    ''' <summary>
    ''' The entry is read, changed and written back to the same index, which keeps the list updated
    ''' whether ElevatorEntry is a structure or a class. An unknown ID moves no elevator, but the
    ''' slot claim below is still attempted.
    ''' </summary>
    Public Sub SetFloorAndReserveSlot(elevatorId As Integer, time As Date)
        Dim elevator As ElevatorEntry
        For index As Integer = 0 To timeBlocks.Count - 1
            If timeBlocks(index).Id = elevatorId Then
                elevator = timeBlocks(index)
                elevator.CurrentFloor = GetDestinationFloor(elevatorId, time)
                timeBlocks(index) = elevator
                Exit For
            End If
        Next

        ReserveSlot(elevatorId, time)
    End Sub

    Public Function GetDestinationFloor(elevatorId As Integer, time As Date) As Integer
        ' Only confirmed reservations match. The first match found wins, and 1 is returned when
        ' there is none.
        For Each reservation As ReservationEntry In reservationsById.Values
            If reservation.ElevatorId = elevatorId AndAlso reservation.Time = time AndAlso reservation.Status = "Confirmed" Then
                Return reservation.ToFloor
            End If
        Next

        Return 1
    End Function

    ''' <summary>
    ''' Claims the first unclaimed slot that starts exactly at the given time. Each start time has
    ''' only one slot, so once elevator 1 holds 07:00, a 07:00 booking on elevator 2 claims nothing,
    ''' and a 07:05 booking matches no slot at all.
    ''' </summary>
    Public Sub ReserveSlot(elevatorId As Integer, time As Date)
        Dim slot As TimeSlotEntry
        For index As Integer = 0 To appointmentSlots.Count - 1
            If appointmentSlots(index).StartTime = time AndAlso appointmentSlots(index).ElevatorId = 0 Then
                slot = appointmentSlots(index)
                slot.IsAvailable = False
                slot.ElevatorId = elevatorId
                appointmentSlots(index) = slot
                Exit For
            End If
        Next
    End Sub

    Public Function CancelReservation(reservationId As Integer) As Boolean
        If reservationsById.ContainsKey(reservationId) Then
            Dim reservation As ReservationEntry = reservationsById(reservationId)
            ' The entry is kept and marked Cancelled, so IsElevatorFreeAt no longer counts it.
            ' Cancelling the same ID again still returns True.
            reservation.Status = "Cancelled"
            reservationsById(reservationId) = reservation
            ' Frees only a slot that this same elevator claimed at this time, so a booking that
            ' claimed no slot frees nothing.
            ReleaseSlot(reservation.ElevatorId, reservation.Time)
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub ReleaseSlot(elevatorId As Integer, time As Date)
        Dim slot As TimeSlotEntry
        For index As Integer = 0 To appointmentSlots.Count - 1
            If appointmentSlots(index).StartTime = time AndAlso appointmentSlots(index).ElevatorId = elevatorId Then
                slot = appointmentSlots(index)
                slot.IsAvailable = True
                ' Resetting ElevatorId to 0 lets ReserveSlot take this slot again.
                slot.ElevatorId = 0
                appointmentSlots(index) = slot
                Exit For
            End If
        Next
    End Sub

    Public Sub AddMaintenanceRecord(elevatorId As Integer, serviceDate As Date, description As String, technician As String)
        Dim record As New MaintenanceEntry
        ' The ID follows the list length, so the first record is 1000.
        record.Id = appointments.Count + 1000
        record.ElevatorId = elevatorId
        record.ServiceDate = serviceDate
        record.Description = description
        record.Technician = technician
        appointments.Add(record)

        ' Every new record marks the elevator under maintenance, and only a later
        ' SetElevatorMaintenance call with False puts it back in service.
        SetElevatorMaintenance(elevatorId, True)
    End Sub

    Public Sub SetElevatorMaintenance(elevatorId As Integer, underMaintenance As Boolean)
        Dim elevator As ElevatorEntry
        For index As Integer = 0 To timeBlocks.Count - 1
            ' An unknown elevator ID changes nothing.
            If timeBlocks(index).Id = elevatorId Then
                elevator = timeBlocks(index)
                elevator.IsUnderMaintenance = underMaintenance
                timeBlocks(index) = elevator
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the state of the first entry with this ID.
    ''' </summary>
    Public Function IsInService(elevatorId As Integer) As Boolean
        For Each elevator As ElevatorEntry In timeBlocks
            If elevator.Id = elevatorId Then
                Return Not elevator.IsUnderMaintenance
            End If
        Next

        ' An unknown elevator ID counts as not free.
        Return False
    End Function

    Public Function GetInServiceElevators() As List(Of Integer)
        Dim inService As New List(Of Integer)

        ' IDs come back in list order, 1 to 4 after defaults, and the list is empty when every
        ' elevator is under maintenance.
        For Each elevator As ElevatorEntry In timeBlocks
            If Not elevator.IsUnderMaintenance Then
                inService.Add(elevator.Id)
            End If
        Next

        Return inService
    End Function

End Class
