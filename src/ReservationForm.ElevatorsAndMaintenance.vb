' Answers queries, builds text reports and makes in-place updates over state that the form shares:
' the reservationsById dictionary, the elevators and maintenanceRecords lists, the accessLevels
' map and config. Reports start a StringBuilder with a header line and add one line per item,
' taking their figures from helpers such as FindConflictingReservations, GetSlotUsagePercent and
' GetUptime. Mutators find an entry by Id, copy it, change the copy and store it back. Lookups by
' reservation id return a default (String.Empty, 0 or False) when the id is missing.
' MoveToElevator depends on its steps running in a fixed order.
Imports System.IO
Imports System.Text

Partial Friend NotInheritable Class ReservationForm

    ''' <summary>
    ''' Checks each active reservation of the user, as returned by GetActiveReservationsForUser,
    ''' with its own elevator, time and Id. The resulting ids keep that order, and a user with no
    ''' reservations gives an empty list.
    ''' </summary>
    Public Function FindConflictingReservations(userName As String) As List(Of Integer)

        Dim conflicts As New List(Of Integer)
        Dim reservations As List(Of ReservationEntry) = GetActiveReservationsForUser(userName)

        For Each r In reservations
            Dim hasConflict As Boolean = HasConflictingReservation(r.ElevatorId, r.Time, r.Id)
            If hasConflict Then

                conflicts.Add(r.Id)
            End If
        Next
        Return conflicts
    End Function

    ''' <summary>
    ''' The header line is always written, so a user without conflicts gets a report with only that
    ''' line.
    ''' </summary>
    Public Function GetUserConflictReport(userName As String) As String
        Dim report As New StringBuilder()
        report.AppendLine($"Conflict Report for User: {userName}")
        For Each conflict In FindConflictingReservations(userName)
            report.AppendLine($"Conflict found for Reservation ID: {conflict}")
        Next

        Return report.ToString()
    End Function

    Public Function IsEmergencyMode() As Boolean
        Dim result As Boolean = config.IsEmergencyMode
        Return result
    End Function

    ''' <summary>
    ''' Searches elevators linearly by Id. The floor is stored as given, with no range check here.
    ''' </summary>
    Public Sub SetElevatorState(elevatorId As Integer, floor As Integer, underMaintenance As Boolean)
        For index As Integer = 0 To elevators.Count - 1
            If elevators(index).Id = elevatorId Then
                Dim r As ElevatorEntry = elevators(index)
                r.CurrentFloor = floor
                r.IsUnderMaintenance = underMaintenance
                ' Storing the copy back is what makes the change stick if ElevatorEntry is a structure.
                ' Only the first elevator with a matching Id is updated, and nothing happens if
                ' none matches.
                elevators(index) = r
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' An unknown id gives String.Empty, so callers cannot tell it apart from a reservation whose
    ''' UserName is empty.
    ''' </summary>
    Public Function GetReservationUser(reservationId As Integer) As String
        If reservationsById.ContainsKey(reservationId) = False Then
            Return String.Empty
        End If
        Return reservationsById(reservationId).UserName
    End Function

    ''' <summary>
    ''' The matcher carries the elevator id into Matches, so Any stops at the first record for this
    ''' elevator. An empty list gives False.
    ''' </summary>
    Public Function HasMaintenanceRecords(elevatorId As Integer) As Boolean
        Dim matcher As New RecordElevatorMatcher()
        matcher.ElevatorId = elevatorId
        Return maintenanceRecords.Any(AddressOf matcher.Matches)
    End Function

    ''' <summary>
    ''' Lines follow the order of maintenanceRecords and are not sorted by ServiceDate.
    ''' </summary>
    Public Function GetElevatorMaintenanceReport(elevatorId As Integer) As String
        Dim report As New StringBuilder()
        report.AppendLine($"Maintenance Report for Elevator {elevatorId}")
        For Each maintenance In maintenanceRecords
            If maintenance.ElevatorId = elevatorId Then
                report.AppendLine($"Date: {maintenance.ServiceDate}, Description: {maintenance.Description}")
            End If
        Next

        Return report.ToString()
    End Function

    ''' <summary>
    ''' Compares against the local clock. A reservation at exactly the current instant counts as
    ''' upcoming, and an unknown id gives False.
    ''' </summary>
    Public Function IsUpcoming(reservationId As Integer) As Boolean
        If reservationsById.ContainsKey(reservationId) = False Then
            Return False
        End If
        Return reservationsById(reservationId).Time >= DateTime.Now
    End Function

    Public Sub Reconfigure(value As Integer, state As Boolean)
        config.ElevatorCount = value
        config.IsEmergencyMode = state
        ' Emptying the list first means GenerateElevators starts from nothing, so every earlier
        ' floor and maintenance setting is discarded.
        elevators.Clear()
        ' Both fields are set before GenerateElevators runs, so it sees the new value and state together.
        GenerateElevators()
    End Sub


    ''' <summary>
    ''' Usage is formatted with two decimals, so a percentage of 12.5 prints as "12.50%".
    ''' </summary>
    Public Function GetElevatorUsageStatistics(elevatorId As Integer) As String
        Dim report As New StringBuilder()
        report.AppendLine($"Usage Statistics for Elevator {elevatorId}")
        report.AppendLine($"Reservations: {CountConfirmedReservations(elevatorId)}")
        report.AppendLine($"Usage: {GetSlotUsagePercent(elevatorId):F2}%")
        Return report.ToString()
    End Function

    Public Function HasActiveReservations() As Boolean
        Return GetActiveReservations().Any()
    End Function

    Public Sub SetMaintenanceDescription(recordId As Integer, description As String)
        For index As Integer = 0 To maintenanceRecords.Count - 1
            If maintenanceRecords(index).Id = recordId Then
                Dim r = maintenanceRecords(index)
                r.Description = description
                ' Same copy and write-back rule as above. Only the first record whose Id matches is
                ' changed.
                maintenanceRecords(index) = r
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the same source as FindConflictingReservations, so the count matches the number of
    ''' reservations that method checks.
    ''' </summary>
    Public Function CountActiveReservations(userName As String) As Integer
        Return GetActiveReservationsForUser(userName).Count
    End Function

    Public Function IsElevatorUnderMaintenance(elevatorId As Integer) As Boolean
        Return FindElevator(elevatorId).IsUnderMaintenance
    End Function

    ''' <summary>
    ''' One line per elevator in list order, each with the same F2 usage figure as
    ''' GetElevatorUsageStatistics.
    ''' </summary>
    Public Function GetSystemUsageReport() As String
        Dim report As New StringBuilder()
        report.AppendLine("System Usage Report")
        For Each elevator In elevators
            report.AppendLine($"Elevator {elevator.Id}: {GetSlotUsagePercent(elevator.Id):F2}%")
        Next

        Return report.ToString()
    End Function

    Public Function HasActiveReservationAt(userName As String, time As DateTime) As Boolean
        For Each reservation In GetActiveReservationsForUser(userName)
            ' Exact DateTime equality, so 10:00:00 and 10:00:30 do not match, and neither do two
            ' times that differ only in ticks.
            If reservation.Time = time Then

                Return True
            End If
        Next

        Return False
    End Function

    Public Sub SaveStatusReport()
        ' The relative path resolves against the process's current directory, and WriteAllText
        ' replaces any existing file.
        File.WriteAllText("status_report.txt", GetStatusReport())
    End Sub

    Public Function GetMaintenanceCount() As Integer
        Dim count As Integer = maintenanceRecords.Count

        Return count
    End Function

    Public Function IsLoadNormal() As Boolean
        ' Strict comparison: a load of 79.9 is normal and 80 is not.
        Return GetSystemLoad() < 80
    End Function

    ''' <summary>
    ''' Does nothing when the reservation id is unknown, IsValidElevator rejects the elevator, or
    ''' IsElevatorFreeAt reports the slot taken. The caller gets no signal in any of these cases.
    ''' </summary>
    Public Sub MoveToElevator(reservationId As Integer, elevatorId As Integer)
        ' The checks run in this order, so the elevator is validated before the reservation's time
        ' is used to test availability.
        If reservationsById.ContainsKey(reservationId) Then
            Dim isValid As Boolean = IsValidElevator(elevatorId)
            If isValid Then
                Dim reservation As ReservationEntry = reservationsById(reservationId)
                Dim isAvailable As Boolean = IsElevatorFreeAt(elevatorId, reservation.Time)
                If isAvailable Then
                    ReleaseSlot(reservation.ElevatorId, reservation.Time)
                    ' Release the old elevator before this line. Once ElevatorId is overwritten, the
                    ' reservation no longer holds the previous elevator id.
                    reservation.ElevatorId = elevatorId
                    ' The reservation is copied out, changed and stored back, so the new ElevatorId reaches
                    ' the dictionary even if ReservationEntry is a structure.
                    reservationsById(reservationId) = reservation
                    ' Example: a reservation on elevator 2 at 9:00 moved to elevator 5 releases
                    ' slot (2, 9:00), stores ElevatorId 5 and then reserves slot (5, 9:00).
                    ReserveSlot(elevatorId, reservation.Time)
                End If
            End If
        End If
    End Sub

    Public Function GetEmergencyCount() As Integer
        ' Reports a count of 1 or 0 taken only from the flag. It does not count events.
        If config.IsEmergencyMode Then

            Return 1
        End If
        Return 0
    End Function

    Public Function IsReservationOwner(reservationId As Integer, userName As String) As Boolean
        If reservationsById.ContainsKey(reservationId) = False Then
            Return False
        End If
        ' String equality with = follows the Option Compare setting, which is case-sensitive under
        ' the default Binary mode.
        Return reservationsById(reservationId).UserName = userName
    End Function

    Public Function GetUserAccessReport() As String
        Dim report As New StringBuilder()
        report.AppendLine("User Access Report")
        ' Lines follow the dictionary's enumeration order.
        For Each user In accessLevels
            report.AppendLine($"User: {user.Key}, Access Level: {user.Value}")
        Next
        Return report.ToString()
    End Function

    Public Function AnyUnderMaintenance() As Boolean
        Return elevators.Any(AddressOf IsInMaintenance)
    End Function

    ' An elevator under maintenance.
    Private Function IsInMaintenance(elevator As ElevatorEntry) As Boolean
        Return elevator.IsUnderMaintenance
    End Function

    Public Function GetReservationElevator(reservationId As Integer) As Integer
        ' Uses the same 0-for-unknown convention as GetReservationOrigin, so a stored elevator id
        ' of 0 looks the same as a missing reservation.
        If reservationsById.ContainsKey(reservationId) = False Then
            Return 0
        End If
        Return reservationsById(reservationId).ElevatorId
    End Function

    Public Function FindElevatorConflicts(elevatorId As Integer) As List(Of Integer)
        Dim conflicts As New List(Of Integer)
        ' Scans every reservation in the dictionary, not only active ones, unlike
        ' FindConflictingReservations, which starts from GetActiveReservationsForUser.
        For Each reservation In reservationsById.Values
            If reservation.ElevatorId = elevatorId Then
                If HasConflictingReservation(elevatorId, reservation.Time, reservation.Id) Then
                    conflicts.Add(reservation.Id)
                End If
            End If
        Next

        Return conflicts
    End Function

    Public Function GetElevatorConflictReport(elevatorId As Integer) As String
        Dim report As New StringBuilder()
        report.AppendLine($"Conflict Report for Elevator {elevatorId}")
        For Each conflict In FindElevatorConflicts(elevatorId)
            report.AppendLine($"Conflict found for Reservation ID: {conflict}")
        Next

        Return report.ToString()
    End Function

    Public Function HasCancelledReservations() As Boolean
        ' The IsCancelled method of the shared selector instance is the predicate, and Any stops
        ' at the first cancelled entry.
        Return reservationsById.Values.Any(AddressOf ReservationSelectors.Instance.IsCancelled)
    End Function

    Public Sub SetMaintenanceDate(recordId As Integer, dateValue As DateTime)
        ' Same copy and write-back rule as SetMaintenanceDescription. The date is stored without
        ' validation.
        For index As Integer = 0 To maintenanceRecords.Count - 1
            If maintenanceRecords(index).Id = recordId Then
                Dim r = maintenanceRecords(index)
                r.ServiceDate = dateValue
                maintenanceRecords(index) = r
                Exit For
            End If
        Next
    End Sub

    Public Function GetUptimeReport() As String
        Dim report As New StringBuilder()
        report.AppendLine("System Uptime Statistics")

        ' TotalHours keeps fractions, so 90 minutes of uptime prints as "1.50 hours".
        report.AppendLine($"Total Uptime: {GetUptime().TotalHours:F2} hours")
        report.AppendLine($"Current Status: {If(config.IsOnline, "Online", "Offline")}")
        Return report.ToString()
    End Function

    Public Function IsKnownUser(userName As String) As Boolean
        Return accessLevels.ContainsKey(userName)
    End Function

    Public Sub SetAllUnderMaintenance(state As Boolean)
        ' ToList takes a snapshot, so SetUnderMaintenance can write entries back into elevators
        ' without the loop enumerating a list that is being changed.
        For Each elevator In elevators.ToList()
            SetUnderMaintenance(elevator.Id, state)
        Next
    End Sub

    Public Function GetReservationOrigin(reservationId As Integer) As Integer
        If reservationsById.ContainsKey(reservationId) = False Then
            Return 0
        End If
        ' An unknown id gives 0, which looks the same as a stored origin of floor 0.
        Return reservationsById(reservationId).FromFloor
    End Function

    Public Function NeedsAttention() As Boolean
        ' A positive GetErrorCount wins. Only when it is zero or less does the config.IsEmergencyMode flag decide.
        Return If(GetErrorCount() > 0, True, config.IsEmergencyMode)
    End Function

End Class
