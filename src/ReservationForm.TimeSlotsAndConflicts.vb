' Tracks reservation time slots, finds reservations that clash on elevator and time, and builds
' text reports, all by reading the shared reservationsById dictionary. Conflicts are defined as
' reservations sharing an elevator and a time; these groups become ReservationConflict lists, and
' the lower-priority members are cancelled. Weighted scores choose an elevator for a reservation
' or the next free time slot. Loops that act on each reservation first copy the keys with ToList,
' so they walk a snapshot rather than the live key collection.
Imports System.Text

Partial Friend NotInheritable Class ReservationForm

#Region " Reservation Management "

    Private elevatorTimeSlots As List(Of ElevatorEntry)
    Private reservationTimeSlots As List(Of TimeSlotEntry)
    Private reservationConflicts As List(Of ReservationConflict)
    Private lastTimeSlotUpdate As DateTime

#End Region
#Region " Time Slot Management "
    Public Sub UpdateTimeSlots(currentTime As DateTime)
        ' Only reservations whose time is strictly earlier than currentTime release their slot;
        ' one exactly at currentTime keeps it.
        For Each reservationId In reservationsById.Keys.ToList()
            UpdateReservationTimeSlots(reservationId, currentTime)
        Next
    End Sub

    Public Function GetReservationTimeSlotCount() As Integer
        ' Counts distinct times across all elevators, so two elevators booked at 9:00 add only one
        ' slot.
        Return reservationsById.Values.Select(Function(r) r.Time).Distinct().Count()
    End Function

    Public Function IsElevatorAvailableAtTime(elevatorID As Integer) As Boolean
        ' Every reservation on the elevator is checked, whatever its time; an elevator with no
        ' reservations gives True because All is true on an empty sequence.
        Return reservationsById.Values.Where(Function(r) r.ElevatorId = elevatorID).All(AddressOf IsReservationSlotFree)
    End Function

    Public Function GetElevatorReservationReport(elevatorID As Integer) As String
        Dim report As New StringBuilder()
        report.AppendLine($"Reservation Time Slot Report for Elevator {elevatorID}")

        ' Lines follow the enumeration order of the dictionary's values; with no matching
        ' reservations only the header is returned.
        For Each reservation In reservationsById.Values
            If reservation.ElevatorId = elevatorID Then
                report.AppendLine($"Reservation {reservation.Id}: Time {reservation.Time}")
            End If
        Next

        Return report.ToString()
    End Function

    Public Function HasReservationTimeConflict(startFloor As String) As Boolean
        Dim floorReservations = GetReservationsForFloor(startFloor)
        Dim reservationTimes = floorReservations.Select(Function(r) r.Time).ToList()
        ' Any repeated time among the floor's reservations counts, even on different elevators:
        ' times 9:00, 9:00, 10:00 give 3 > 2, so True.
        Return reservationTimes.Count > reservationTimes.Distinct().Count()
    End Function

    Public Sub UpdateReservationTimeSlots(reservationId As Integer, currentTime As DateTime)
        Dim reservation As ReservationEntry = reservationsById(reservationId)
        ' A reservation whose time has passed gives its slot back.
        If reservation.Time < currentTime Then
            ReleaseSlot(reservation.ElevatorId, reservation.Time)
        End If
    End Sub

    Public Function GetReservationsForFloor(startFloor As String) As List(Of ReservationEntry)
        ' FromFloor is numeric, so it is matched through its string form and startFloor must be
        ' written the same way, such as "5".
        Return reservationsById.Values.Where(Function(r) r.FromFloor.ToString() = startFloor).ToList()
    End Function

    Public Sub UpdateTimeSlotCount()
        LogMessage($"Reservation time slot count updated: {GetReservationTimeSlotCount()}")
    End Sub

#End Region

#Region " Reservation Query and Report "

    Public Function CountReservationsAtFloor(startFloor As String) As Integer
        Dim floorReservations = GetReservationsForFloor(startFloor)
        ' Counts distinct times rather than reservations: times 9:00, 9:00, 10:00 give 2.
        Return floorReservations.Select(Function(r) r.Time).Distinct().Count()
    End Function

    Public Function IsReservationValid() As Boolean
        ' True as soon as one reservation passes; with no reservations at all it is False.
        Return reservationsById.Values.Any(AddressOf IsWithinValidSlot)
    End Function

    Public Function GetReservationSystemReport() As String
        Dim report As New StringBuilder()
        report.AppendLine("System Reservation Elevator Conflict Report")

        For Each elevatorID In elevators.Select(Function(elevator) elevator.Id)
            For Each reservationID In FindElevatorConflicts(elevatorID)
                report.AppendLine($"Elevator {elevatorID}: Conflict for Reservation ID {reservationID}")
            Next
        Next

        Return report.ToString()
    End Function

    Public Function AreAllReservationsValid(startFloor As String) As Boolean
        ' A floor with no reservations gives True.
        Return GetReservationsForFloor(startFloor).All(AddressOf HasValidFloors)
    End Function

#End Region

#Region " Reservation Conflict Resolution "

    Public Sub UpdateReservationsForElevator(elevatorID As Integer)
        For Each reservationId In reservationsById.Keys.ToList()
            UpdateReservationForElevator(reservationId, elevatorID)
        Next
    End Sub

    Public Sub UpdateReservationForElevator(reservationId As Integer, elevatorID As Integer)
        Dim reservation As ReservationEntry = reservationsById(reservationId)
        ' Reservations on other elevators are left untouched.
        If reservation.ElevatorId <> elevatorID Then Return
        ' The best suitable elevator is chosen, and MoveToElevator moves the reservation there only when that
        ' elevator is free at its time.
        ResolveLightLoadConflict(reservation)
        ' By this point ResolveLightLoadConflict has already set reservation.ElevatorId to the
        ' chosen elevator, so that is the target passed here.
        MoveToElevator(reservationId, reservation.ElevatorId)
    End Sub

    Public Function GetSuitableElevatorsForLightLoad() As List(Of Integer)
        ' Elevators not under maintenance that are still under their booking limit.
        Return GetInServiceElevators().Where(AddressOf CanTakeMoreBookings).ToList()
    End Function

    Public Function GetTotalConflictCount() As Integer
        Dim total As Integer = 0
        For Each elevatorID In elevators.Select(Function(elevator) elevator.Id)
            ' Uses the same FindElevatorConflicts results as GetReservationSystemReport, so the
            ' total equals that report's line count minus its header.
            total += FindElevatorConflicts(elevatorID).Count
        Next
        Return total
    End Function

    Public Function HasConflicts(elevatorID As Integer) As Boolean
        Return FindElevatorConflicts(elevatorID).Any()
    End Function

    Public Function CalculateElevatorSuitabilityScore(startFloor As String, reservationTime As DateTime) As Double
        Dim baseScore As Double = 1.05
        Dim timeFactor As Double = If(reservationTime.Hour >= 7 AndAlso reservationTime.Hour <= 10, 1.5, 1.0)
        Dim loadLevel As Integer = 4
        ' startFloor is not read and loadLevel is fixed at 4, so the divisor is 1.4: hours 7
        ' through 10 give 1.05 × 1.5 / 1.4 = 1.125, other hours 0.75, and the cap of 5 is never
        ' reached with these values.
        Dim score As Double = baseScore * timeFactor / (1 + loadLevel / 10)
        Return Math.Min(score, 5)
    End Function

    Public Sub ResolveLightLoadConflict(ByRef reservation As ReservationEntry)
        Dim suitableElevators = GetSuitableElevatorsForLightLoad()
        Dim bestScore As Double = Double.MinValue
        Dim bestElevatorId As Integer = 0

        For Each elevatorId In suitableElevators
            Dim loadFactor As Double = GetSlotUsagePercent(elevatorId) / 100
            Dim availabilityFactor As Double = If(HasConfirmedReservations(elevatorId), 0.7, 1.0)
            Dim distanceFactor As Double = 1 - Math.Abs(reservation.FromFloor - GetElevatorFloor(elevatorId)) / 50
            ' Example: an elevator at floor 10 with confirmed reservations and 25% slot usage, for
            ' a reservation from floor 20, scores 0.7×0.4 + 0.8×0.4 + 0.75×0.2 = 0.75.
            Dim score As Double = availabilityFactor * 0.4 + distanceFactor * 0.4 + (1 - loadFactor) * 0.2

            ' The strict comparison keeps the first elevator in list order on a tie; if no
            ' elevator is suitable, ElevatorId is set to 0.
            If score > bestScore Then
                bestScore = score
                bestElevatorId = elevatorId
            End If
        Next

        ' reservation is passed ByRef, so the caller's variable receives the new elevator.
        reservation.ElevatorId = bestElevatorId
    End Sub

    Public Function NextAvailableTimeSlot(startTime As DateTime, elevatorId As Integer, targetFloor As Integer) As DateTime
        ' Find the next available time slot that does not conflict with existing reservations
        Dim freeTimeSlots = timeSlots.Where(
        Function(ts) ts.StartTime > startTime AndAlso ts.IsAvailable)

        Dim bestTimeSlot As TimeSlotEntry = Nothing
        Dim bestScore As Double = Double.MaxValue ' Lower score is better

        For Each timeSlot In freeTimeSlots
            Dim timeDiffScore As Double = Math.Abs((timeSlot.StartTime - startTime).TotalMinutes)
            Dim elevatorLoadScore As Double = 2.02
            Dim floorDistanceScore As Double = Math.Abs(targetFloor - elevatorId) / 50

            ' elevatorLoadScore and floorDistanceScore are the same for every slot, so slots rank
            ' by time alone and the earliest free slot after startTime wins. On a tie, the first
            ' slot in list order is kept.
            Dim totalScore As Double = (timeDiffScore * 0.5) + (elevatorLoadScore * 0.3) + (floorDistanceScore * 0.2)

            If totalScore < bestScore Then
                bestScore = totalScore
                bestTimeSlot = timeSlot
            End If
        Next

        ' A chosen slot whose StartTime is DateTime.MinValue is not used, and startTime is
        ' returned instead.
        Return If(bestTimeSlot.StartTime <> DateTime.MinValue, bestTimeSlot.StartTime, startTime)
    End Function

#End Region

#Region " Reservation Cleanup and Monitoring "

    Public Sub CheckForAndHandlePriorityConflicts()
        ' Grouping uses an anonymous type with Key fields, so reservations group by equal
        ' ElevatorId and Time; ToList fixes the groups before any cancellation changes the
        ' dictionary.
        Dim slotGroups As List(Of ReservationConflict) = reservationsById.Values.GroupBy(Function(r) New With {Key r.ElevatorId, Key r.Time}).Select(Function(g) New ReservationConflict(g)).ToList()

        ' Only groups holding at least two different priorities are handled; a group where all
        ' share one priority is left as it is.
        For Each conflict In slotGroups.Where(Function(c) c.conflictPriorities.Distinct().Count() > 1)
            Dim maxPriority = conflict.Max(Function(r) r.Priority)
            ' Everything below the group's highest priority is cancelled and ties at the top are
            ' all kept: priorities 3, 3, 1 cancel only the 1.
            Dim reservationsToCancel = conflict.Where(Function(r) r.Priority < maxPriority)
            For Each reservation In reservationsToCancel
                CancelReservation(CInt(reservation.Id))
                LogMessage(String.Format("Auto-cancelled reservation {0} due to priority conflict", reservation.Id))
            Next
        Next
    End Sub

    Public Function CheckAndHandleMaintenance(elevatorId As Integer) As DateTime
        Dim elevatorReservations = reservationsById.Values.Where(Function(r) r.ElevatorId = elevatorId)
        Dim usageCount As Integer = elevatorReservations.Count()
        Dim lastMaintenance As DateTime = GetLastMaintenanceDate(elevatorId)
        Dim daysSinceMaintenance As Double = (DateTime.Now - lastMaintenance).TotalDays
        ' Usage and age are averaged: 200 reservations and 45 days give (0.2 + 1.5) / 2 = 0.85,
        ' which is over 0.8; with no reservations, more than 48 days are needed.
        Dim maintenanceScore As Double = (usageCount / 1000 + daysSinceMaintenance / 30) / 2

        If maintenanceScore > 0.8 Then
            ' Scheduled for 02:00 on the following calendar day, whatever time it is now.
            Dim maintenanceScheduled As DateTime = DateTime.Now.AddDays(1).Date.AddHours(2)
            AddMaintenanceRecord(elevatorId, maintenanceScheduled, "Predictive Maintenance", "Auto-Tech")
            Return maintenanceScheduled
        End If

        ' DateTime.MinValue signals that nothing was scheduled.
        Return DateTime.MinValue
    End Function

#End Region

    ''' <summary>
    ''' Reservations that share an elevator and a time.
    ''' </summary>
    Public Class ReservationConflict
        Inherits List(Of ReservationEntry)

        Public Sub New(reservations As IEnumerable(Of ReservationEntry))
            ' The List(Of T) constructor copies the sequence, so the group holds its own snapshot
            ' of the reservations.
            MyBase.New(reservations)
        End Sub

        Public ReadOnly Property conflictPriorities As IEnumerable(Of Integer)
            Get
                ' Evaluated lazily on each access, so it reflects the list's current contents.
                Return Me.Select(Function(r) r.Priority)
            End Get
        End Property
    End Class

End Class
