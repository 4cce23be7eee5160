' Holds elevator reservations, maintenance records and user access levels, answering yes/no
' queries and building plain-text reports over them. The reservation dictionary and maintenance
' list are the caller's own collections, so status changes made here are seen by anyone else
' holding them. Access levels start empty and stay so until LoadAccessLevels fills them. Most
' checks funnel into shared helpers near the end: IsElevatorOperational for maintenance,
' IsValidRoute and GetAccessLevel for reservation checks, and GetErrorLog for reports. The Log
' methods each append one timestamped line to a text file.
Imports System.Text

Partial Friend NotInheritable Class ElevatorController
    Private reservations As Dictionary(Of Integer, Reservation)
    Private accessLevels As Dictionary(Of String, Integer)
    Private activityLog As List(Of ActivityEntry)
    Private maintenanceRecords As List(Of MaintenanceRecord)
    Private lastUpdated As DateTime
    Private emergencyState As ElevatorTrafficSystem.SharedState.EmergencyState

    ''' <summary>
    ''' Stores the passed reservation dictionary and maintenance list by reference rather than
    ''' copying them, so later edits by either side show up in both.
    ''' </summary>
    Public Sub New(ByVal reservations As Dictionary(Of Integer, Reservation), ByVal maintenanceRecords As List(Of MaintenanceRecord), ByVal emergencyState As ElevatorTrafficSystem.SharedState.EmergencyState)
        Me.reservations = reservations
        Me.maintenanceRecords = maintenanceRecords
        accessLevels = New Dictionary(Of String, Integer)
        activityLog = New List(Of ActivityEntry)
        Me.emergencyState = emergencyState
    End Sub

    ''' <summary>
    ''' The error lines come from GetErrorLog, so a report built during an emergency lists
    ''' "Emergency mode active" as an error and also shows the mode as Active.
    ''' </summary>
    Public Function GetEmergencyReport() As String
        Dim report = New StringBuilder
        report.AppendLine("System Emergency Report")
        For Each errorMessage As String In GetErrorLog()
            report.AppendLine(String.Format("Error: {0}", errorMessage))
        Next
        report.AppendLine(String.Format("Emergency Mode: {0}", If(emergencyState.IsActive, "Active", "Inactive")))
        Return report.ToString()
    End Function

    ''' <summary>
    ''' An unknown id gives False, the same answer as an elevator under due maintenance, so callers
    ''' cannot tell the two cases apart.
    ''' </summary>
    Public Function IsReservationElevatorOperational(ByVal reservationId As Integer) As Boolean
        If reservations.ContainsKey(reservationId) Then
            Return IsElevatorOperational(reservations(reservationId).ElevatorId)
        Else
            Return False
        End If
    End Function

    Public Sub SetAllReservationStatuses(ByVal status As String)
        ' Looping over a snapshot of the keys lets SetReservationStatus write back into the
        ' dictionary without enumerating it while it changes.
        For Each reservationId As Integer In reservations.Keys.ToList()
            SetReservationStatus(reservationId, status)
        Next
    End Sub

    Public Function GetMaintenanceTechnician(ByVal elevatorId As Integer) As String
        ' Only the first record in list order for the elevator counts; an elevator with no record
        ' gives an empty string.
        For Each record As MaintenanceRecord In maintenanceRecords
            If record.ElevatorId = elevatorId Then
                Return record.Technician
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Any due, unfinished record makes this True, even one that fell due a fraction of an hour
    ''' ago.
    ''' </summary>
    Public Function HasDowntime() As Boolean
        Return GetTotalDowntime() > 0
    End Function

    Public Sub SetElevatorReservationStatuses(ByVal elevatorId As Integer, ByVal status As String)
        ' Also loops over a snapshot of the keys, for the same reason as
        ' SetAllReservationStatuses.
        For Each reservationId As Integer In reservations.Keys.ToList()
            If reservations(reservationId).ElevatorId = elevatorId Then
                SetReservationStatus(reservationId, status)
            End If
        Next
    End Sub

    Public Function GetMaintenanceCount() As Integer
        Return maintenanceRecords.Count
    End Function

    Public Function IsReservationRouteValid(ByVal reservationId As Integer) As Boolean
        If reservations.ContainsKey(reservationId) Then
            Dim reservation = reservations(reservationId)
            Return IsValidRoute(reservation.FromFloor, reservation.ToFloor)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The header line is always written, so a user with no records still gets a one-line report.
    ''' </summary>
    Public Function GetUserMaintenanceReport(ByVal userName As String) As String
        Dim report = New StringBuilder
        report.AppendLine(String.Format("Maintenance Report for User: {0}", userName))
        For Each record As MaintenanceRecord In maintenanceRecords
            If record.Technician = userName Then
                report.AppendLine(String.Format("Elevator {0}: {1}, {2}", record.ElevatorName, record.ScheduledDate, record.Status))
            End If
        Next
        Return report.ToString()
    End Function

    Public Function HasPendingReservations() As Boolean
        Return reservations.Values.Any(AddressOf ControllerPredicates.Instance.IsPending)
    End Function

    ''' <summary>
    ''' Clear-then-copy replaces the whole table, and later edits to the passed dictionary do not
    ''' reach this one. Passing Nothing throws after the old levels are already cleared.
    ''' </summary>
    Public Sub LoadAccessLevels(ByVal levels As Dictionary(Of String, Integer))
        accessLevels.Clear()
        For Each pair As KeyValuePair(Of String, Integer) In levels
            accessLevels.Add(pair.Key, pair.Value)
        Next
    End Sub

    ''' <summary>
    ''' Returns 0 for an unknown id, which is outside IsValidRoute's 1 to 50 range but looks the
    ''' same as a stored ToFloor of 0.
    ''' </summary>
    Public Function GetReservationDestination(ByVal reservationId As Integer) As Integer
        If reservations.ContainsKey(reservationId) Then
            Return reservations(reservationId).ToFloor
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Unlike IsElevatorOperational, this also returns False while emergency mode is active,
    ''' whatever the maintenance state.
    ''' </summary>
    Public Function IsElevatorAvailable(ByVal elevatorId As Integer) As Boolean
        Return CheckElevatorAvailability(elevatorId)
    End Function

    Public Function GetAccessReport() As String
        Dim report = New StringBuilder
        report.AppendLine("System Access Report")
        For Each pair As KeyValuePair(Of String, Integer) In accessLevels
            report.AppendLine(String.Format("User: {0}, Level: {1}", pair.Key, pair.Value))
        Next
        Return report.ToString()
    End Function

    Public Function HasMaintenanceRecords() As Boolean
        Return maintenanceRecords.Any()
    End Function

    Public Sub LogEmergencyCount()
        LogMessage(String.Format("Emergency count updated: {0}", GetEmergencyCount()))
    End Sub

    Public Function GetReservationCount() As Integer
        Return reservations.Count
    End Function

    Public Function UserHasActiveReservations(ByVal userName As String) As Boolean
        Return GetReservationsForUser(userName).Any(AddressOf ControllerPredicates.Instance.IsActiveReservation)
    End Function

    Public Function GetElevatorReservationReport(ByVal elevatorId As Integer) As String
        Dim report = New StringBuilder
        report.AppendLine(String.Format("Reservation Report for Elevator {0}", elevatorId))
        For Each reservation As Reservation In reservations.Values
            ' Only "Confirmed" reservations are listed; other statuses for the same elevator are
            ' left out.
            If reservation.ElevatorId = elevatorId AndAlso reservation.Status = "Confirmed" Then
                report.AppendLine(String.Format("ID: {0}, Time: {1}, From: {2}, To: {3}", reservation.Id, reservation.Time, reservation.FromFloor, reservation.ToFloor))
            End If
        Next
        Return report.ToString()
    End Function

    Public Function HasAdministrators() As Boolean
        Return accessLevels.Any(AddressOf ControllerPredicates.Instance.IsAdministrator)
    End Function

    Public Sub UpdateMaintenanceStatus(ByVal elevatorId As Integer, ByVal status As String)
        ' Only the first record for the elevator is changed, and an elevator with no record leaves
        ' the list untouched.
        For index = 0 To maintenanceRecords.Count - 1
            If maintenanceRecords(index).ElevatorId = elevatorId Then
                ' Reading the record, setting Status and writing it back into the same slot keeps
                ' the change in the list whichever way MaintenanceRecord is declared.
                Dim record = maintenanceRecords(index)
                record.Status = status
                maintenanceRecords(index) = record
                Exit For
            End If
        Next
    End Sub

    Public Function GetErrorStatistics() As String
        Dim report = New StringBuilder
        report.AppendLine("System Error Statistics")
        ' GetErrorLog is built anew for the count and again for the lines below, so it is computed
        ' twice per report.
        report.AppendLine(String.Format("Total Errors: {0}", GetErrorCount()))
        For Each errorMessage As String In GetErrorLog()
            report.AppendLine(String.Format("Error: {0}", errorMessage))
        Next
        Return report.ToString()
    End Function

    Public Function IsReservationAuthorized(ByVal reservationId As Integer) As Boolean
        If reservations.ContainsKey(reservationId) Then
            ' Needs a level above zero: unknown users get 0 and so fail, and a negative level
            ' fails too.
            Return GetAccessLevel(reservations(reservationId).UserName) > 0
        Else
            Return False
        End If
    End Function

    Public Sub LogReservationCount()
        LogMessage(String.Format("Reservation count updated: {0}", GetReservationCount()))
    End Sub

    ''' <summary>
    ''' DateTime.MinValue marks "no record for this elevator"; otherwise the first matching record's
    ''' date is returned.
    ''' </summary>
    Public Function GetMaintenanceDate(ByVal elevatorId As Integer) As DateTime
        For Each record As MaintenanceRecord In maintenanceRecords
            If record.ElevatorId = elevatorId Then
                Return record.ScheduledDate
            End If
        Next
        Return DateTime.MinValue
    End Function

    Public Function AllReservationsValid() As Boolean
        ' On an empty dictionary All returns True, so no reservations counts as all valid.
        Return reservations.Values.All(AddressOf IsReservationValid)
    End Function

    Public Function GetReservationReport() As String
        Dim report = New StringBuilder
        report.AppendLine("System Reservation Report")
        For Each reservation As Reservation In GetAllReservations()
            report.AppendLine(String.Format("ID: {0}, Elevator: {1}, Time: {2}, User: {3}", reservation.Id, reservation.ElevatorId, reservation.Time, reservation.UserName))
        Next
        Return report.ToString()
    End Function

    ''' <summary>
    ''' Reservations of every status count, including completed ones.
    ''' </summary>
    Public Function HasReservationToFloor(ByVal userName As String, ByVal floor As Integer) As Boolean
        For Each reservation As Reservation In GetReservationsForUser(userName)
            If reservation.ToFloor = floor Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Sub LogMaintenanceCount()
        LogMessage(String.Format("Maintenance count updated: {0}", GetMaintenanceCount()))
    End Sub

    Public Function GetAccessCount() As Integer
        Return accessLevels.Count
    End Function

    Public Function HasReservationsForElevator(ByVal elevatorId As Integer) As Boolean
        Dim matcher = New ElevatorMatcher With {.ElevatorId = elevatorId}
        Return reservations.Values.Any(AddressOf matcher.Matches)
    End Function

    ''' <summary>
    ''' The header is always written; each conflicting id then gets its own line.
    ''' </summary>
    Public Function GetConflictReport(ByVal userName As String) As String
        Dim report = New StringBuilder
        report.AppendLine(String.Format("Reservation Conflict Report for User: {0}", userName))
        For Each reservationId As Integer In FindConflictingReservations(userName)
            report.AppendLine(String.Format("Conflict found for Reservation ID: {0}", reservationId))
        Next
        Return report.ToString()
    End Function

    Public Function AllReservationsComplete() As Boolean
        ' Like AllReservationsValid, this is True when there are no reservations.
        Return reservations.Values.All(AddressOf IsReservationComplete)
    End Function

    Public Sub LogAccessCount()
        LogMessage(String.Format("Access count updated: {0}", GetAccessCount()))
    End Sub

    ' The rules below are ReservationForm's (GetErrorLog, GetErrorCount, GetEmergencyCount, IsValidRoute, GetAccessLevel, FindConflictingReservations, SetReservationStatus, LogMessage) on this class's own data.
    Public Function GetErrorLog() As List(Of String)
        Dim list = New List(Of String)
        ' Each check adds at most one line, so the log has 0 to 2 entries. For example, an active
        ' emergency with 10001 reservations gives both, while exactly 10000 reservations does not
        ' raise the capacity warning.
        If emergencyState.IsActive Then list.Add("Emergency mode active")
        If reservations.Count > 10000 Then list.Add("Database capacity warning")
        Return list
    End Function

    Public Function GetErrorCount() As Integer
        Return GetErrorLog().Count
    End Function

    Public Function GetEmergencyCount() As Integer
        ' Gives 1 or 0 from the current flag alone; past emergencies are not counted.
        Return If(emergencyState.IsActive, 1, 0)
    End Function

    Public Function IsElevatorOperational(ByVal elevatorId As Integer) As Boolean
        ' An elevator is down while a maintenance record for it is due and not "Completed".
        Return Not maintenanceRecords.Any(Function(record) record.ElevatorId = elevatorId AndAlso record.ScheduledDate <= DateTime.Now AndAlso record.Status <> "Completed")
    End Function

    Public Function CheckElevatorAvailability(ByVal elevatorId As Integer) As Boolean
        Return Not emergencyState.IsActive AndAlso IsElevatorOperational(elevatorId)
    End Function

    ''' <summary>
    ''' Example: two due unfinished records dated 3 hours and 1.5 hours ago sum to 4.5; records
    ''' dated in the future add nothing.
    ''' </summary>
    Public Function GetTotalDowntime() As Double
        ' Hours since each due, unfinished maintenance record's date.
        Return maintenanceRecords.Where(Function(record) record.ScheduledDate <= DateTime.Now AndAlso record.Status <> "Completed").Sum(Function(record) (DateTime.Now - record.ScheduledDate).TotalHours)
    End Function

    ''' <summary>
    ''' An unknown id is ignored silently. As in UpdateMaintenanceStatus, the write-back keeps the
    ''' change in the dictionary.
    ''' </summary>
    Public Sub SetReservationStatus(ByVal reservationId As Integer, ByVal status As String)
        If reservations.ContainsKey(reservationId) Then
            Dim reservation = reservations(reservationId)
            reservation.Status = status
            reservations(reservationId) = reservation
        End If
    End Sub

    ''' <summary>
    ''' Both floors must lie in 1 to 50 inclusive; direction is not checked, so 7 to 7 and 30 to 2
    ''' are valid, while 0 to 5 and 1 to 51 are not.
    ''' </summary>
    Public Function IsValidRoute(ByVal fromFloor As Integer, ByVal toFloor As Integer) As Boolean
        Return fromFloor >= 1 AndAlso toFloor >= 1 AndAlso fromFloor <= 50 AndAlso toFloor <= 50
    End Function

    Public Sub LogMessage(ByVal message As String)
        ' The relative path resolves against the process's current directory, and the file is
        ' created if absent. DateTime.Now is formatted with the current culture, and CrLf ends
        ' each entry.
        System.IO.File.AppendAllText("system_log.txt", String.Format("{0}: {1}", DateTime.Now, message) & ControlChars.CrLf)
    End Sub

    Public Function GetReservationsForUser(ByVal userName As String) As List(Of Reservation)
        ' Matching is by user name on every reservation regardless of status; an unknown user
        ' gives an empty list.
        Return reservations.Values.Where(Function(reservation) reservation.UserName = userName).ToList()
    End Function

    Public Function GetAccessLevel(ByVal userName As String) As Integer
        ' An unknown user has level 0.
        If Not accessLevels.ContainsKey(userName) Then Return 0
        Return accessLevels(userName)
    End Function

    Public Function IsReservationValid(ByVal reservation As Reservation) As Boolean
        ' Ties a reservation to both rules used elsewhere: a 1 to 50 route and a user level above
        ' zero.
        Return IsValidRoute(reservation.FromFloor, reservation.ToFloor) AndAlso GetAccessLevel(reservation.UserName) > 0
    End Function

    Public Function IsReservationComplete(ByVal reservation As Reservation) As Boolean
        Return reservation.Status = "Completed"
    End Function

    Public Function GetAllReservations() As List(Of Reservation)
        Return reservations.Values.ToList()
    End Function

    Public Function FindConflictingReservations(ByVal userName As String) As List(Of Integer)
        ' As in ReservationForm.FindConflictingReservations: a user's active reservation conflicts when another "Confirmed"
        ' reservation has the same elevator and exactly the same time.
        Dim conflicts = New List(Of Integer)
        ' A reservation is added once however many others clash with it, and ids come out in the
        ' order the dictionary enumerates them. Each candidate scans every reservation, so the
        ' cost grows with the user's reservations times the total.
        For Each reservation As Reservation In GetReservationsForUser(userName).Where(AddressOf ControllerPredicates.Instance.IsActiveReservation)
            If reservations.Values.Any(Function(other) other.Id <> reservation.Id AndAlso other.ElevatorId = reservation.ElevatorId AndAlso other.Time = reservation.Time AndAlso other.Status = "Confirmed") Then
                conflicts.Add(reservation.Id)
            End If
        Next
        Return conflicts
    End Function

End Class
