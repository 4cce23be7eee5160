Partial Friend NotInheritable Class ReservationForm
    Private clinicConfig As New ElevatorTrafficSystem.SharedState.ReservationConfig ' Configuration

    ' The reservations by id: the same dictionary the other parts call x.
    Private Property doctors As Dictionary(Of Integer, ReservationEntry)
        Get
            Return x
        End Get
        Set(value As Dictionary(Of Integer, ReservationEntry))
            x = value
        End Set
    End Property
    Private doctorIdByName As New Dictionary(Of String, Integer)

    ' Timeblock generation
    Private timeBlocks As New List(Of ElevatorEntry)
    Private appointmentSlots As New List(Of TimeSlotEntry)

    ' Appointment storage
    Private appointments As New List(Of MaintenanceEntry)
    Private currentUser As String

    Sub InitializeSystem()
        ' Initialize doctors dictionary and related structures
        doctors = New Dictionary(Of Integer, ReservationEntry)
        timeBlocks = New List(Of ElevatorEntry)
        doctorIdByName = New Dictionary(Of String, Integer)

        ' Initialize timeblock and slot containers to avoid NullReference
        appointmentSlots = New List(Of TimeSlotEntry)

        ' Initialize appointments container
        appointments = New List(Of MaintenanceEntry)

        ' The other parts keep the same collections and configuration under their own names.
        elevators = timeBlocks
        co = doctorIdByName
        cp = appointmentSlots
        xRecords = appointments
        maintenanceRecords = appointments
        entryLog = appointments
        maintenanceLogs = appointments
        recordList = appointments
        threatList = appointments
        config = clinicConfig

        ApplyDefaults()
    End Sub

    Public Sub ApplyDefaults()
        currentUser = ""
        clinicConfig.IsOnline = True
        clinicConfig.InitializeTime = Date.Now
        ' GenerateElevatorsAndSlots creates this many blocks, so blocks 1 to 4 are created.
        clinicConfig.ElevatorCount = 4
        clinicConfig.IsEmergencyMode = False
        ' Appointment IDs start at 1000.
        clinicConfig.NextAppointmentID = 1000

        ' Generation appends to the lists, so its callers (InitializeSystem, ResetSystem) recreate or
        ' clear them first.
        GenerateElevatorsAndSlots()

    End Sub

    Public Sub GenerateElevatorsAndSlots()
        GenerateElevators()
        GenerateTimeSlots()
    End Sub

    Public Sub GenerateElevators()
        For blockNumber As Integer = 1 To clinicConfig.ElevatorCount
            Dim block As New ElevatorEntry
            block.Id = blockNumber
            block.OperatingStart = Date.Today.AddHours(6)
            block.OperatingEnd = Date.Today.AddHours(22)
            block.IsUnderMaintenance = False
            block.CurrentFloor = 1
            timeBlocks.Add(block)
        Next
    End Sub

    Public Sub GenerateTimeSlots()
        Dim today As Date = Date.Today

        ' Morning slots
        For hour As Integer = 7 To 10
            For minute As Integer = 0 To 59 Step 15
                Dim slot As New TimeSlotEntry
                slot.StartTime = today.AddHours(hour).AddMinutes(minute)
                slot.EndTime = slot.StartTime.AddMinutes(15)
                slot.IsFree = True
                slot.ElevatorId = 0
                appointmentSlots.Add(slot)
            Next
        Next

        ' Evening slots
        For eveningHour As Integer = 17 To 20
            For eveningMinute As Integer = 0 To 59 Step 15
                Dim eveningSlot As New TimeSlotEntry
                eveningSlot.StartTime = today.AddHours(eveningHour).AddMinutes(eveningMinute)
                eveningSlot.EndTime = eveningSlot.StartTime.AddMinutes(15)
                eveningSlot.IsFree = True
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

    Public Function Login(username As String, password As String) As Boolean
        ' A Nothing username makes ContainsKey throw. The key match is case-sensitive, and a
        ' failed login leaves currentUser unchanged.
        If users.ContainsKey(username) Then
            If users(username) = password Then
                currentUser = username
                Return True
            End If
        End If

        Return False
    End Function

    Public Function IsWithinSlot(time As Date) As Boolean
        For Each slot As TimeSlotEntry In appointmentSlots
            ' Both ends are inclusive, so a time such as 07:15 matches the slot ending 07:15 and
            ' the slot starting 07:15.
            If time >= slot.StartTime AndAlso time <= slot.EndTime Then
                Return True
            End If
        Next

        Return False
    End Function

    Public Function BookReservation(doctorName As String, blockId As Integer, appointmentTime As Date, category As Integer, priority As Integer) As Integer
        If Not clinicConfig.IsOnline Or clinicConfig.IsEmergencyMode Or currentUser = "" Then
            Return -1
        End If

        ' The clash check runs only when the time falls inside a generated slot; for other times
        ' it is skipped.
        If IsWithinSlot(appointmentTime) AndAlso Not IsElevatorFreeAt(blockId, appointmentTime) Then
            Return -2
        End If

        Dim appointment As New ReservationEntry
        appointment.Id = clinicConfig.NextAppointmentID
        appointment.UserName = doctorName
        appointment.ElevatorId = blockId
        appointment.Time = appointmentTime
        appointment.FromFloor = category
        appointment.ToFloor = priority
        appointment.Priority = GetUserPriority(doctorName)
        appointment.Status = "Confirmed"
        ' The appointment ID is the dictionary key, and Add throws on a duplicate key, so the
        ' counter only advances after the entry is stored.
        doctors.Add(clinicConfig.NextAppointmentID, appointment)
        clinicConfig.NextAppointmentID += 1

        ' This must follow the Add above, because the new block priority is read back from the
        ' stored appointment.
        SetFloorAndReserveSlot(blockId, appointmentTime)
        Return appointment.Id
    End Function

    Public Function IsElevatorFreeAt(blockId As Integer, time As Date) As Boolean
        For Each appointment As ReservationEntry In doctors.Values
            If appointment.ElevatorId = blockId AndAlso appointment.Time = time AndAlso appointment.Status = "Confirmed" Then
                Return False
            End If
        Next

        For Each slot As TimeSlotEntry In appointmentSlots
            If slot.ElevatorId = blockId AndAlso slot.StartTime = time AndAlso Not slot.IsFree Then
                Return False
            End If
        Next

        Return True
    End Function

    Public Function GetUserPriority(doctorName As String) As Integer
        If doctorIdByName.ContainsKey(doctorName) Then
            Return doctorIdByName(doctorName)
        Else
            ' Names that are not known all map to ID 1.
            Return 1
        End If
    End Function

    Public Sub SetFloorAndReserveSlot(blockId As Integer, time As Date)
        Dim block As ElevatorEntry
        For i As Integer = 0 To timeBlocks.Count - 1
            If timeBlocks(i).Id = blockId Then
                block = timeBlocks(i)
                block.CurrentFloor = GetDestinationFloor(blockId, time)
                timeBlocks(i) = block
                Exit For
            End If
        Next

        ReserveSlot(blockId, time)
    End Sub

    Public Function GetDestinationFloor(blockId As Integer, time As Date) As Integer
        ' Only confirmed appointments match. The first match found wins, and 1 is returned when
        ' there is none.
        For Each appointment As ReservationEntry In doctors.Values
            If appointment.ElevatorId = blockId AndAlso appointment.Time = time AndAlso appointment.Status = "Confirmed" Then
                Return appointment.ToFloor
            End If
        Next

        Return 1
    End Function

    Public Sub ReserveSlot(blockId As Integer, time As Date)
        Dim slot As TimeSlotEntry
        For i As Integer = 0 To appointmentSlots.Count - 1
            ' Only a free slot whose start equals the time exactly is taken, and only the first
            ' such slot. A time between slot starts reserves nothing.
            If appointmentSlots(i).StartTime = time AndAlso appointmentSlots(i).ElevatorId = 0 Then
                slot = appointmentSlots(i)
                slot.IsFree = False
                slot.ElevatorId = blockId
                appointmentSlots(i) = slot
                Exit For
            End If
        Next
    End Sub

    Public Function CancelReservation(appointmentId As Integer) As Boolean
        If doctors.ContainsKey(appointmentId) Then
            Dim appointment As ReservationEntry = doctors(appointmentId)
            ' The entry is kept and marked Cancelled, so IsElevatorFreeAt no longer counts it.
            ' Cancelling the same ID again still returns True.
            appointment.Status = "Cancelled"
            doctors(appointmentId) = appointment
            ReleaseSlot(appointment.ElevatorId, appointment.Time)
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub ReleaseSlot(blockId As Integer, time As Date)
        Dim slot As TimeSlotEntry
        For i As Integer = 0 To appointmentSlots.Count - 1
            If appointmentSlots(i).StartTime = time AndAlso appointmentSlots(i).ElevatorId = blockId Then
                slot = appointmentSlots(i)
                slot.IsFree = True
                ' Resetting Y to 0 lets ReserveSlot take this slot again.
                slot.ElevatorId = 0
                appointmentSlots(i) = slot
                Exit For
            End If
        Next
    End Sub

    Public Sub AddMaintenanceRecord(blockId As Integer, reservationDate As Date, purpose As String, reservedBy As String)
        Dim reservation As New MaintenanceEntry
        ' The ID follows the list length, so the first reservation is 1000.
        reservation.Id = appointments.Count + 1000
        reservation.ElevatorId = blockId
        reservation.ServiceDate = reservationDate
        reservation.Description = purpose
        reservation.Technician = reservedBy
        appointments.Add(reservation)

        SetElevatorMaintenance(blockId, True)
    End Sub

    Public Sub SetElevatorMaintenance(blockId As Integer, booked As Boolean)
        Dim block As ElevatorEntry
        For i As Integer = 0 To timeBlocks.Count - 1
            ' An unknown block ID changes nothing.
            If timeBlocks(i).Id = blockId Then
                block = timeBlocks(i)
                block.IsUnderMaintenance = booked
                timeBlocks(i) = block
                Exit For
            End If
        Next
    End Sub

    Public Function IsInService(blockId As Integer) As Boolean
        For Each block As ElevatorEntry In timeBlocks
            If block.Id = blockId Then
                Return Not block.IsUnderMaintenance
            End If
        Next

        ' An unknown block ID counts as not free.
        Return False
    End Function

    Public Function GetInServiceElevators() As List(Of Integer)
        Dim freeBlocks As New List(Of Integer)

        For Each block As ElevatorEntry In timeBlocks
            If Not block.IsUnderMaintenance Then
                freeBlocks.Add(block.Id)
            End If
        Next

        Return freeBlocks
    End Function

End Class
