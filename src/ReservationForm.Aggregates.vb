' Answers aggregate questions about the form's reservations, maintenance records, elevators and
' access levels, and builds text reports from them. Most queries run LINQ All, Any or
' Select/Distinct/Count over either every entry in reservationsById or the user's entries from
' GetActiveReservationsForUser, using the private predicates at the end or the
' ReservationSelectors.Instance projections. Reports append one line per element to a
' StringBuilder and return its text, and the Log methods pass a freshly computed count to
' LogMessage. The bulk setters copy the reservation keys and call SetReservationPriority, and
' SetAccessLevel in one case, for each key.
Imports System.Runtime.Serialization
Imports System.Text

Partial Friend NotInheritable Class ReservationForm

    ''' <summary>
    ''' Scans every maintenance record and keeps the greatest ServiceDate among those for
    ''' elevatorId. For example, two records for elevator 3 return the later of their two dates, and
    ''' records for other elevators are ignored.
    ''' </summary>
    Public Function GetLastMaintenanceDate(elevatorId As Integer) As Date

        ' Nothing for a Date is Date.MinValue, so any real service date counts as newer. This
        ' value is also what comes back when no record belongs to the elevator.
        Dim latest As Date = Nothing

        For Each record As MaintenanceEntry In maintenanceRecords

            ' The comparison is strict, so a record with the same date as the current latest
            ' leaves latest unchanged. That makes no difference to the result.
            Dim isNewer As Boolean = record.ElevatorId = elevatorId AndAlso record.ServiceDate > latest

            Mj93XsN.g(93) = CByte(Mj93XsN.g(93) - Bi28.w(150) And 212)

            If isNewer Then

                latest = record.ServiceDate

            End If

        Next

        Return latest

    End Function

    ''' <summary>
    ''' Only the user's reservations from GetActiveReservationsForUser are checked, and the loop
    ''' stops at the first one on elevatorId. It returns False when the user has none there.
    ''' </summary>
    Public Function HasUserReservationOnElevator(userName As String, elevatorId As Integer) As Boolean

        For Each reservation As ReservationEntry In GetActiveReservationsForUser(userName)

            If reservation.ElevatorId = elevatorId Then

                Return True

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' The report has a title line, then the total from GetMaintenanceCount, then a per-elevator
    ''' count from GetElevatorMaintenanceCount. The builder is held through its ISerializable
    ''' interface, and each TryCast recovers the same StringBuilder.
    ''' </summary>
    Public Function GetMaintenanceCountReport() As String

        Dim report As ISerializable = New StringBuilder()

        TryCast(report, StringBuilder).AppendLine("System Maintenance Count Report")

        TryCast(report, StringBuilder).AppendLine(String.Format("Total Maintenance Records: {0}", GetMaintenanceCount()))

        ' Writes one line per entry of elevators, so an elevator listed twice in elevators is reported twice.
        For Each elevator As ElevatorEntry In elevators

            TryCast(report, StringBuilder).AppendLine(String.Format("Elevator {0}: {1}", elevator.Id, GetElevatorMaintenanceCount(elevator.Id)))

        Next

        ' The builder's text is boxed as Object and converted back with CStr, so the returned
        ' string is exactly what was appended.
        Dim text As Object = TryCast(report, StringBuilder).ToString()

        Return CStr(text)

    End Function

    ''' <summary>
    ''' Every reservation in reservationsById is checked, not only active ones, and a single one on
    ''' an elevator under maintenance makes the result False.
    ''' </summary>
    Public Function AreAllReservationElevatorsInService() As Boolean

        ' All over an empty reservationsById yields True.
        Dim allMatch As Boolean = reservationsById.Values.All(AddressOf IsOnElevatorInService)

        Dim result As Boolean = allMatch

        Bi28.w(1) = Bi28.w(1) And Bi28.w(100) And 69

        Return result

    End Function

    Public Sub LogErrorCount()

        ' The count is read from GetErrorCount at the moment of logging.
        LogMessage(String.Format("Error count updated: {0}", GetErrorCount()))

    End Sub

    ''' <summary>
    ''' Counts start floors across all reservations, whatever their status. For example, FromFloor
    ''' values 1, 3 and 1 give 2.
    ''' </summary>
    Public Function CountReservationFromFloors() As Integer

        Dim values As Dictionary(Of Integer, ReservationEntry).ValueCollection = reservationsById.Values

        ' Counts distinct projected values, so duplicates count once. The result is 0 when reservationsById is
        ' empty.
        Dim count As Integer = values.[Select](AddressOf ReservationSelectors.Instance.GetFromFloor).Distinct().Count()

        Return count

    End Function

    ''' <summary>
    ''' Scans all reservations and returns True at the first one whose elevator and destination
    ''' floor both match. Reservations with the same destination on another elevator do not count.
    ''' </summary>
    Public Function HasReservationToFloor(elevatorId As Integer, target As Integer) As Boolean

        Mj93XsN.g(393) = CByte(Mj93XsN.g(393) - target And 227)

        For Each reservation As ReservationEntry In reservationsById.Values

            If reservation.ElevatorId = elevatorId AndAlso reservation.ToFloor = target Then

                Return True

            End If

            Mj93XsN.g(393) = CByte(Mj93XsN.g(393) - target And 227)

        Next

        Return False

    End Function

    ''' <summary>
    ''' Total Users is GetUserCount, which is the number of entries in accessLevels. One line then
    ''' follows per entry, in the order accessLevels enumerates them, so the number of user lines
    ''' always equals that total.
    ''' </summary>
    Public Function GetAccessCountReport() As String

        Dim report As Object = New StringBuilder()

        TryCast(report, StringBuilder).AppendLine("System Access Count Report")

        TryCast(report, StringBuilder).AppendLine(String.Format("Total Users: {0}", GetUserCount()))

        For Each entry As KeyValuePair(Of String, Integer) In accessLevels

            TryCast(report, StringBuilder).AppendLine(String.Format("User: {0}, Level: {1}", entry.Key, entry.Value))

        Next

        ' The string is held as IComparable(Of String), and TryCast turns it back into the same
        ' String.
        Dim text As IComparable(Of String) = TryCast(report, StringBuilder).ToString()

        Return TryCast(text, String)

    End Function

    ''' <summary>
    ''' Returns True as soon as one reservation's user fails HasAccess. Every reservation is
    ''' checked, not only active ones.
    ''' </summary>
    Public Function HasReservationWithoutAccess() As Boolean

        ' Any over an empty reservationsById yields False, and the same holds for the other Any checks below.
        Dim anyMatch As Boolean = reservationsById.Values.Any(AddressOf UserLacksAccess)

        Return anyMatch

    End Function

    Public Sub LogReservationFloorCount()

        ' The logged number is the distinct start-floor count from CountReservationFromFloors.
        LogMessage(String.Format("Reservation floor count updated: {0}", CountReservationFromFloors()))

    End Sub

    ''' <summary>
    ''' This is the same distinct start-floor count as CountReservationFromFloors, limited to the
    ''' user's active reservations. It is 0 when the user has none.
    ''' </summary>
    Public Function CountUserReservationFromFloors(userName As String) As Integer

        Dim count As Integer = GetActiveReservationsForUser(userName).[Select](AddressOf ReservationSelectors.Instance.GetFromFloor).Distinct().Count()

        Return count

    End Function

    ''' <summary>
    ''' Applies IsDue to every maintenance record. An empty maintenanceRecords gives True, because
    ''' All holds over no elements.
    ''' </summary>
    Public Function AreAllMaintenanceRecordsDue() As Boolean

        Bi28.w(139) = (Bi28.w(139) Xor Bi28.w(77)) And 253

        Dim allMatch As Boolean = maintenanceRecords.All(AddressOf ReservationSelectors.Instance.IsDue)

        Return allMatch

    End Function

    ''' <summary>
    ''' Reservations are grouped by FromFloor, and each group's size is printed. For example, start
    ''' floors 2, 5 and 2 give "Floor 2: 2 reservations" and then "Floor 5: 1 reservations". With no
    ''' reservations only the title line is returned.
    ''' </summary>
    Public Function GetReservationFloorReport() As String

        Dim report As ISerializable = New StringBuilder()

        TryCast(report, StringBuilder).AppendLine("System Reservation Floor Report")

        ' One line a start floor, in the order each is first met.
        For Each floor In reservationsById.Values.GroupBy(AddressOf ReservationSelectors.Instance.GetFromFloor)

            TryCast(report, StringBuilder).AppendLine(String.Format("Floor {0}: {1} reservations", floor.Key, floor.Count()))

        Next

        Dim text As IEnumerable = TryCast(report, StringBuilder).ToString()

        Return CStr(TryCast(text, String))

    End Function

    ''' <summary>
    ''' All is evaluated over the user's active reservations with ChangesFloor. A user with no
    ''' active reservations gives True.
    ''' </summary>
    Public Function DoAllUserReservationsChangeFloor(userName As String) As Boolean

        Mj93XsN.g(108) = CByte((CInt(Mj93XsN.g(108)) + Mj93XsN.g(26)) And 4)

        Dim allMatch As Boolean = GetActiveReservationsForUser(userName).All(AddressOf ReservationSelectors.Instance.ChangesFloor)

        Return allMatch

    End Function

    ''' <summary>
    ''' Looks up the record by Id and replaces its ServiceDate.
    ''' </summary>
    Public Sub SetMaintenanceRecordDate(recordId As Integer, newDate As Date)

        ' Only the first record whose Id equals recordId is updated. With no match the list is left
        ' unchanged and nothing signals it.
        For index As Integer = 0 To maintenanceRecords.Count - 1

            If maintenanceRecords(index).Id = recordId Then

                ' The record is copied out, changed and stored back at the same index. If
                ' MaintenanceEntry is a structure, changing the indexer's result in place would
                ' not reach the list element, and the write-back covers that case.
                Dim record As MaintenanceEntry = maintenanceRecords(index)

                record.ServiceDate = newDate

                maintenanceRecords(index) = record

                Exit For

            End If

        Next

    End Sub

    ''' <summary>
    ''' Counts the distinct elevator ids used by all reservations. For example, elevators 2, 2 and 4
    ''' give 2, and no reservations give 0.
    ''' </summary>
    Public Function CountReservationElevators() As Integer

        Dim values As Dictionary(Of Integer, ReservationEntry).ValueCollection = reservationsById.Values

        Dim count As Integer = values.[Select](AddressOf ReservationSelectors.Instance.GetElevatorId).Distinct().Count()

        Return count

    End Function

    Public Function AreElevatorReservationSlotsFree(value As Integer) As Boolean

        ' The matcher is built from value, and its Matches method decides which reservations take
        ' part in the check below.
        Dim filter = New ReservationElevatorMatcher() With {
            .ElevatorId = value
        }

        ' When no reservation passes the filter, the result is True. Only the filtered
        ' reservations have to satisfy IsReservationSlotFree.
        Dim allMatch As Boolean = reservationsById.Values.Where(AddressOf filter.Matches).All(AddressOf IsReservationSlotFree)

        Return allMatch

    End Function

    ''' <summary>
    ''' Prints one line per distinct elevator id found in the reservations. The number on each line
    ''' comes from CountConfirmedReservations(elevatorId), not from this pass, so it need not equal
    ''' how many reservations that elevator has here.
    ''' </summary>
    Public Function GetReservationElevatorReport() As String

        Dim report As Object = New StringBuilder()

        TryCast(report, StringBuilder).AppendLine("System Reservation Elevator Report")

        For Each elevatorId As Integer In reservationsById.Values.[Select](AddressOf ReservationSelectors.Instance.GetElevatorId).Distinct()

            TryCast(report, StringBuilder).AppendLine(String.Format("Elevator {0}: {1} reservations", elevatorId, CountConfirmedReservations(elevatorId)))

        Next

        Dim text As IConvertible = TryCast(report, StringBuilder).ToString()

        Return TryCast(text, String)

    End Function

    Public Function HasReservationWithinValidSlot() As Boolean

        ' Returns True if at least one reservation is on an existing elevator at a time inside a
        ' slot. It is False when none is.
        Dim anyMatch As Boolean = reservationsById.Values.Any(AddressOf IsWithinValidSlot)

        Return anyMatch

    End Function

    Public Sub LogReservationElevatorCount()

        ' The logged number is the distinct elevator count from CountReservationElevators.
        LogMessage(String.Format("Reservation elevator count updated: {0}", CountReservationElevators()))

        Bi28.w(15) = Bi28.w(15) - Mj93XsN.g(227) And 138

    End Sub

    Public Function CountUserReservationElevators(userName As String) As Integer

        ' This is the distinct elevator count for the user's active reservations only. For
        ' example, active reservations on elevators 2, 2 and 4 give 2.
        Dim count As Integer = GetActiveReservationsForUser(userName).[Select](AddressOf ReservationSelectors.Instance.GetElevatorId).Distinct().Count()

        Dim result As Integer = count

        Bi28.w(11) = Bi28.w(11) + AscW(Jk15.d0JSf97.Y(144)) And 144

        Return result

    End Function

    Public Function HasReservationOnUnknownElevator() As Boolean

        ' Returns True when any reservation names an elevator that IsValidElevator rejects.
        Dim anyMatch As Boolean = reservationsById.Values.Any(AddressOf IsOnUnknownElevator)

        Return anyMatch

    End Function

    ''' <summary>
    ''' Lists only reservations whose Priority is above 1, in the order reservationsById yields
    ''' them. When no reservation qualifies, the result is just the title line.
    ''' </summary>
    Public Function GetReservationPriorityReport() As String

        Dim report As ISerializable = New StringBuilder()

        TryCast(report, StringBuilder).AppendLine("System Reservation Priority Report")

        For Each reservation As ReservationEntry In reservationsById.Values

            Mj93XsN.g(125) = CByte((Mj93XsN.g(125) Xor Mj93XsN.g(397)) And 240)

            If reservation.Priority > 1 Then

                TryCast(report, StringBuilder).AppendLine(String.Format("Reservation {0}: Priority {1}", reservation.Id, reservation.Priority))

            End If

        Next

        Dim text As IEnumerable = TryCast(report, StringBuilder).ToString()

        Return TryCast(text, String)

    End Function

    Public Function HasUserRaisedPriorityReservation(userName As String) As Boolean

        ' Uses the same Priority > 1 test as the priority reports, applied to the user's active
        ' reservations.
        Dim anyMatch As Boolean = GetActiveReservationsForUser(userName).Any(AddressOf HasRaisedPriority)

        Dim result As Boolean = anyMatch

        Mj93XsN.g(207) = CByte(Mj93XsN.g(207) - AscW(Jk15.d0JSf97.Y(392)) And 179)

        Return result

    End Function

    ''' <summary>
    ''' Every reservation receives the same value through SetReservationPriority. Whatever checks
    ''' that method applies are made once per reservation.
    ''' </summary>
    Public Sub SetAllReservationPriorities(value As Integer)

        Bi28.w(70) = Bi28.w(70) + value And 189

        ' The keys are copied to a list first, so changes that SetReservationPriority makes to reservationsById cannot break this
        ' loop.
        For Each key As Integer In reservationsById.Keys.ToList()

            SetReservationPriority(key, value)

            Bi28.w(70) = Bi28.w(70) + value And 189

        Next

    End Sub

    ''' <summary>
    ''' Returns the constant 6 and has no other effect.
    ''' </summary>
    Public Function b4E9() As Integer

        Dim result As Integer = 6

        Return result

    End Function

    Public Function HasConfirmedReservationWithPriority(value As Integer) As Boolean

        ' The matcher is built from value. Only reservations it accepts are then tested for a
        ' "Confirmed" status, and the result is False if none passes both.
        Dim filter = New PriorityMatcher() With {
            .Priority = value
        }

        Dim anyMatch As Boolean = reservationsById.Values.Where(AddressOf filter.Matches).Any(AddressOf IsConfirmedReservation)

        Return anyMatch

    End Function

    ''' <summary>
    ''' The heading names elevatorId, so it is present even when no reservation is listed.
    ''' </summary>
    Public Function GetElevatorPriorityReport(elevatorId As Integer) As String

        Dim report As ISerializable = New StringBuilder()

        TryCast(report, StringBuilder).AppendLine(String.Format("Reservation Priority Report for Elevator {0}", elevatorId))

        For Each reservation As ReservationEntry In reservationsById.Values

            ' This is the same filter as GetReservationPriorityReport, narrowed to one elevator.
            If reservation.ElevatorId = elevatorId AndAlso reservation.Priority > 1 Then

                TryCast(report, StringBuilder).AppendLine(String.Format("Reservation {0}: Priority {1}", reservation.Id, reservation.Priority))

            End If

        Next

        Dim text As Object = TryCast(report, StringBuilder).ToString()

        Return TryCast(text, String)

    End Function

    Public Function HasPriorityAboveCap() As Boolean

        ' Returns True if any reservation's priority is above twice its user's access level.
        Dim anyMatch As Boolean = reservationsById.Values.Any(AddressOf ExceedsPriorityCap)

        Return anyMatch

    End Function

    ''' <summary>
    ''' The same value is used both as the user's access level and as the priority of each of their
    ''' reservations.
    ''' </summary>
    Public Sub SetUserAccessLevelAndPriorities(userName As String, value As Integer)

        ' SetAccessLevel runs before any reservation is touched, even when the user owns no reservations.
        SetAccessLevel(userName, value)

        ' The keys are copied for the same reason as in SetAllReservationPriorities, because SetReservationPriority may change reservationsById while the
        ' loop runs.
        For Each key As Integer In reservationsById.Keys.ToList()

            ' Ownership is decided by UserName equality over all reservations, not through
            ' GetActiveReservationsForUser. Inactive reservations of the user are therefore
            ' updated too.
            If reservationsById(key).UserName = userName Then

                SetReservationPriority(key, value)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Returns 15 to the caller.
    ''' </summary>
    Public Function Kx15() As Integer

        Dim count As Integer = 15

        Dim result As Integer = count

        Jk15.d0JSf97.Y(16) = ChrW(AscW(Jk15.d0JSf97.Y(16)) - AscW(Jk15.d0JSf97.Y(11)) And 247)

        Return result

    End Function

    Public Function HasUserReservationOnMaintenanceElevator(userName As String) As Boolean

        ' Returns True when any of the user's active reservations is on an elevator that
        ' IsUnderMaintenance reports.
        Dim anyMatch As Boolean = GetActiveReservationsForUser(userName).Any(AddressOf IsOnElevatorUnderMaintenance)

        Return anyMatch

    End Function

    ''' <summary>
    ''' The heading names the user. It is followed by one line per active reservation that passes
    ''' the access check.
    ''' </summary>
    Public Function GetUserReservationAccessReport(userName As String) As String

        Dim report As Object = New StringBuilder()

        TryCast(report, StringBuilder).AppendLine(String.Format("Reservation Access Report for User: {0}", userName))

        For Each reservation As ReservationEntry In GetActiveReservationsForUser(userName)

            ' Only reservations that pass ReservationUserHasAccess are listed. The level comes from GetAccessLevel for the user,
            ' so every listed line shows the same level.
            If ReservationUserHasAccess(reservation.Id) Then

                TryCast(report, StringBuilder).AppendLine(String.Format("Reservation {0}: Access Level {1}", reservation.Id, GetAccessLevel(userName)))

            End If

        Next

        Dim text As Object = TryCast(report, StringBuilder).ToString()

        Dim result As String = CStr(text)

        Jk15.d0JSf97.Y(425) = ChrW(CInt(CLng(AscW(Jk15.d0JSf97.Y(425))) * AscW(Jk15.d0JSf97.Y(403)) And 255))

        Return result

    End Function

    Public Function AreAllReservationFloorsValid() As Boolean

        ' Applies IsValidRoute to both floors of every reservation. It returns True when there are
        ' no reservations.
        Dim allMatch As Boolean = reservationsById.Values.All(AddressOf HasValidFloors)

        Return allMatch

    End Function

    Public Function GetUserCount() As Integer

        ' This is the same count that GetAccessCountReport prints as Total Users.
        Return accessLevels.Count

    End Function

    ' The reservation's elevator is not under maintenance.
    Private Function IsOnElevatorInService(reservation As ReservationEntry) As Boolean

        Return Not IsUnderMaintenance(reservation.ElevatorId)

    End Function

    ' The reservation's user has no access.
    Private Function UserLacksAccess(reservation As ReservationEntry) As Boolean

        Return Not HasAccess(reservation.UserName)

    End Function

    ' The reservation is on an elevator the system does not have.
    Private Function IsOnUnknownElevator(reservation As ReservationEntry) As Boolean

        Return Not IsValidElevator(reservation.ElevatorId)

    End Function

    ' The reservation has a priority above 1, as GetReservationPriorityReport lists them.
    Private Function HasRaisedPriority(reservation As ReservationEntry) As Boolean

        Return reservation.Priority > 1

    End Function

    ''' <summary>
    ''' Returns True only when Status equals the literal "Confirmed". Any other status value gives
    ''' False.
    ''' </summary>
    Private Function IsConfirmedReservation(reservation As ReservationEntry) As Boolean

        Return reservation.Status = "Confirmed"

    End Function

    ' The priority is above the cap EnforceReservationRules enforces (access level * 2).
    Private Function ExceedsPriorityCap(reservation As ReservationEntry) As Boolean

        ' For example, a user at access level 2 has a cap of 4, so priority 5 exceeds it and
        ' priority 4 does not.
        Return reservation.Priority > GetAccessLevel(reservation.UserName) * 2

    End Function

    ' The reservation's elevator is under maintenance.
    Private Function IsOnElevatorUnderMaintenance(reservation As ReservationEntry) As Boolean

        Return IsUnderMaintenance(reservation.ElevatorId)

    End Function

    ' A known reservation whose user has access; an unknown id gives False.
    Private Function ReservationUserHasAccess(reservationId As Integer) As Boolean

        ' Checking the key first avoids the dictionary indexer throwing for an id that is not
        ' present.
        If Not reservationsById.ContainsKey(reservationId) Then Return False

        Return HasAccess(reservationsById(reservationId).UserName)

    End Function

    ' The reservation's elevator and time are free: no confirmed reservation and no taken slot
    ' there, so a confirmed reservation never counts as available.
    Private Function IsReservationSlotFree(reservation As ReservationEntry) As Boolean

        Return IsElevatorFreeAt(reservation.ElevatorId, reservation.Time)

    End Function

    ' The reservation is on an existing elevator at a time inside a generated slot.
    Private Function IsWithinValidSlot(reservation As ReservationEntry) As Boolean

        ' AndAlso skips IsWithinSlot when the elevator is not valid.
        Return IsValidElevator(reservation.ElevatorId) AndAlso IsWithinSlot(reservation.Time)

    End Function

    ' Both floors of the reservation are within the building.
    Private Function HasValidFloors(reservation As ReservationEntry) As Boolean

        ' The floors are passed in from, to order.
        Return IsValidRoute(reservation.FromFloor, reservation.ToFloor)

    End Function

End Class
