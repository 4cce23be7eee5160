Partial Friend NotInheritable Class b6B2
    Private clinicConfig As New i5G7.Xc98.s7QF ' Configuration

    Private doctors As New Dictionary(Of Integer, Aj74)
    Private doctorIdByName As New Dictionary(Of String, Integer)

    ' Timeblock generation
    Private timeBlocks As New List(Of Wa94)
    Private appointmentSlots As New List(Of Zf74)

    ' Appointment storage
    Private appointments As New List(Of Rd60)
    Private currentUser As String

    Sub InitializeClinic()
        ' Initialize doctors dictionary and related structures
        doctors = New Dictionary(Of Integer, Aj74)
        timeBlocks = New List(Of Wa94)
        doctorIdByName = New Dictionary(Of String, Integer)

        ' Initialize timeblock and slot containers to avoid NullReference
        appointmentSlots = New List(Of Zf74)

        ' Initialize appointments container
        appointments = New List(Of Rd60)


        currentUser = ""
        clinicConfig.IsOpen = True
        clinicConfig.InitializeTime = Date.Now
        ' GenerateTimeBlocks creates this many blocks, so blocks 1 to 4 are created.
        clinicConfig.curr_state = 4
        clinicConfig.isLoggedIn = False
        ' Appointment IDs start at 1000.
        clinicConfig.NextAppointmentID = 1000

        ' Generation appends to the lists, so they are recreated above before it runs.
        GenerateTimeBlocks()

    End Sub

    Public Sub GenerateTimeBlocks()
        For blockNumber As Integer = 1 To clinicConfig.curr_state
            Dim block As New Wa94
            block.BlockID = blockNumber
            block.StartTime = Date.Today.AddHours(6)
            block.EndTime = Date.Today.AddHours(22)
            block.IsBooked = False
            block.Priority = 1
            timeBlocks.Add(block)
        Next

        GenerateAppointmentSlots()
    End Sub

    Public Sub GenerateAppointmentSlots()
        Dim today As Date = Date.Today

        ' Morning slots
        For hour As Integer = 7 To 10
            For minute As Integer = 0 To 59 Step 15
                Dim slot As New Zf74
                slot.StartTime = today.AddHours(hour).AddMinutes(minute)
                slot.EndTime = slot.StartTime.AddMinutes(15)
                slot.IsAvailable = True
                slot.BlockID = 0
                appointmentSlots.Add(slot)
            Next
        Next

        ' Evening slots
        For eveningHour As Integer = 17 To 20
            For eveningMinute As Integer = 0 To 59 Step 15
                Dim eveningSlot As New Zf74
                eveningSlot.StartTime = today.AddHours(eveningHour).AddMinutes(eveningMinute)
                eveningSlot.EndTime = eveningSlot.StartTime.AddMinutes(15)
                eveningSlot.IsAvailable = True
                eveningSlot.BlockID = 0
                appointmentSlots.Add(eveningSlot)
            Next
        Next
    End Sub

    Public Function Login(username As String, password As String) As Boolean
        ' User credentials (username -> password)
        Dim users As New Dictionary(Of String, String)
        users.Add("admin", "<ADMIN_PASSWORD>")
        users.Add("user1", "<USER1_PASSWORD>")
        users.Add("manager", "<MANAGER_PASSWORD>")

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
        For Each slot As Zf74 In appointmentSlots
            ' Both ends are inclusive, so a time such as 07:15 matches the slot ending 07:15 and
            ' the slot starting 07:15.
            If time >= slot.StartTime AndAlso time <= slot.EndTime Then
                Return True
            End If
        Next

        Return False
    End Function

    Public Function BookAppointment(doctorName As String, blockId As Integer, appointmentTime As Date, category As Integer, priority As Integer) As Integer
        If Not clinicConfig.IsOpen Or clinicConfig.isLoggedIn Then
            Return -1
        End If

        ' The clash check runs only when the time falls inside a generated slot; for other times
        ' it is skipped.
        If IsWithinSlot(appointmentTime) AndAlso Not IsBlockAvailable(blockId, appointmentTime) Then
            Return -2
        End If

        Dim appointment As New Aj74
        appointment.ID = clinicConfig.NextAppointmentID
        appointment.DoctorName = doctorName
        appointment.BlockID = blockId
        appointment.AppointmentTime = appointmentTime
        appointment.Category = category
        appointment.Priority = priority
        appointment.DoctorID = GetDoctorId(doctorName)
        appointment.Status = "Confirmed"
        ' The appointment ID is the dictionary key, and Add throws on a duplicate key, so the
        ' counter only advances after the entry is stored.
        doctors.Add(clinicConfig.NextAppointmentID, appointment)
        clinicConfig.NextAppointmentID += 1

        ' This must follow the Add above, because the new block priority is read back from the
        ' stored appointment.
        UpdateBlockPriority(blockId, appointmentTime)
        Return appointment.ID
    End Function

    Public Function IsBlockAvailable(blockId As Integer, time As Date) As Boolean
        For Each appointment As Aj74 In doctors.Values
            If appointment.BlockID = blockId AndAlso appointment.AppointmentTime = time AndAlso appointment.Status = "Confirmed" Then
                Return False
            End If
        Next

        For Each slot As Zf74 In appointmentSlots
            If slot.BlockID = blockId AndAlso slot.StartTime = time AndAlso Not slot.IsAvailable Then
                Return False
            End If
        Next

        Return True
    End Function

    Public Function GetDoctorId(doctorName As String) As Integer
        If doctorIdByName.ContainsKey(doctorName) Then
            Return doctorIdByName(doctorName)
        Else
            ' Names that are not known all map to ID 1.
            Return 1
        End If
    End Function

    Public Sub UpdateBlockPriority(blockId As Integer, time As Date)
        Dim block As Wa94
        For i As Integer = 0 To timeBlocks.Count - 1
            If timeBlocks(i).BlockID = blockId Then
                block = timeBlocks(i)
                block.Priority = GetAppointmentPriority(blockId, time)
                timeBlocks(i) = block
                Exit For
            End If
        Next

        ReserveSlot(blockId, time)
    End Sub

    Public Function GetAppointmentPriority(blockId As Integer, time As Date) As Integer
        ' Cancelled appointments also match here. The first match found wins, and 1 is returned
        ' when there is none.
        For Each appointment As Aj74 In doctors.Values
            If appointment.BlockID = blockId AndAlso appointment.AppointmentTime = time Then
                Return appointment.Priority
            End If
        Next

        Return 1
    End Function

    Public Sub ReserveSlot(blockId As Integer, time As Date)
        Dim slot As Zf74
        For i As Integer = 0 To appointmentSlots.Count - 1
            ' Only a free slot whose start equals the time exactly is taken, and only the first
            ' such slot. A time between slot starts reserves nothing.
            If appointmentSlots(i).StartTime = time AndAlso appointmentSlots(i).BlockID = 0 Then
                slot = appointmentSlots(i)
                slot.IsAvailable = False
                slot.BlockID = blockId
                appointmentSlots(i) = slot
                Exit For
            End If
        Next
    End Sub

    Public Function CancelAppointment(appointmentId As Integer) As Boolean
        If doctors.ContainsKey(appointmentId) Then
            Dim appointment As Aj74 = doctors(appointmentId)
            ' The entry is kept and marked Cancelled, so IsBlockAvailable no longer counts it.
            ' Cancelling the same ID again still returns True.
            appointment.Status = "Cancelled"
            doctors(appointmentId) = appointment
            ReleaseSlot(appointment.BlockID, appointment.AppointmentTime)
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub ReleaseSlot(blockId As Integer, time As Date)
        Dim slot As Zf74
        For i As Integer = 0 To appointmentSlots.Count - 1
            If appointmentSlots(i).StartTime = time AndAlso appointmentSlots(i).BlockID = blockId Then
                slot = appointmentSlots(i)
                slot.IsAvailable = True
                ' Resetting BlockID to 0 lets ReserveSlot take this slot again.
                slot.BlockID = 0
                appointmentSlots(i) = slot
                Exit For
            End If
        Next
    End Sub

    Public Sub AddReservation(blockId As Integer, reservationDate As Date, purpose As String, reservedBy As String)
        Dim reservation As New Rd60
        ' The ID follows the list length, so the first reservation is 1000.
        reservation.ReservationID = appointments.Count + 1000
        reservation.BlockID = blockId
        reservation.ReservationDate = reservationDate
        reservation.Purpose = purpose
        reservation.ReservedBy = reservedBy
        appointments.Add(reservation)

        SetBlockBooked(blockId, True)
    End Sub

    Public Sub SetBlockBooked(blockId As Integer, booked As Boolean)
        Dim block As Wa94
        For i As Integer = 0 To timeBlocks.Count - 1
            ' An unknown block ID changes nothing.
            If timeBlocks(i).BlockID = blockId Then
                block = timeBlocks(i)
                block.IsBooked = booked
                timeBlocks(i) = block
                Exit For
            End If
        Next
    End Sub

    Public Function IsBlockFree(blockId As Integer) As Boolean
        For Each block As Wa94 In timeBlocks
            If block.BlockID = blockId Then
                Return Not block.IsBooked
            End If
        Next

        ' An unknown block ID counts as not free.
        Return False
    End Function

    Public Function GetFreeBlocks() As List(Of Integer)
        Dim freeBlocks As New List(Of Integer)

        For Each block As Wa94 In timeBlocks
            If Not block.IsBooked Then
                freeBlocks.Add(block.BlockID)
            End If
        Next

        Return freeBlocks
    End Function

End Class
