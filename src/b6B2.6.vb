Imports System.IO
Imports System.Text

Partial Friend NotInheritable Class ReservationForm

    Public Function Fk5m(userName As String) As List(Of Integer)

        Dim conflicts As New List(Of Integer)
        Dim reservations As List(Of Aj74) = Kx9i(userName)

        ' Returns an empty list when the user has no reservations.
        For Each r In reservations
            Dim hasConflict As Boolean = k2H5(r.Q, r.t, r.B)
            If hasConflict Then

                conflicts.Add(r.B)
            End If
        Next
        Return conflicts
    End Function

    Public Function c0QZ(userName As String) As String
        Dim report As New StringBuilder()
        report.AppendLine($"Conflict Report for User: {userName}")
        For Each conflict In Fk5m(userName)
            report.AppendLine($"Conflict found for Reservation ID: {conflict}")
        Next

        Return report.ToString()
    End Function

    Public Function z4N2() As Boolean
        Dim result As Boolean = N.l
        Return result
    End Function

    Public Sub Zz3k(elevatorId As Integer, newValue As Integer, newState As Boolean)
        For index As Integer = 0 To k.Count - 1
            If k(index).L = elevatorId Then
                Dim r As Wa94 = k(index)
                r.a = newValue
                r.N = newState
                ' Storing the copy back is what makes the change stick if Wa94 is a structure.
                ' Only the first elevator with a matching L is updated, and nothing happens if
                ' none matches.
                k(index) = r
                Exit For
            End If
        Next
    End Sub

    Public Function q1RK(reservationId As Integer) As String
        If x.ContainsKey(reservationId) = False Then
            Return String.Empty
        End If
        Return x(reservationId).V
    End Function

    Public Function d3NR(elevatorId As Integer) As Boolean
        Dim closure As New b4MS()
        closure.B = elevatorId
        Return maintenanceRecords.Any(AddressOf closure.n8S7)
    End Function

    Public Function Kn60(elevatorId As Integer) As String
        Dim report As New StringBuilder()
        report.AppendLine($"Maintenance Report for Elevator {elevatorId}")
        For Each maintenance In maintenanceRecords
            If maintenance.a = elevatorId Then
                report.AppendLine($"Date: {maintenance.k}, Description: {maintenance.J}")
            End If
        Next

        Return report.ToString()
    End Function

    Public Function x5N0(reservationId As Integer) As Boolean
        If x.ContainsKey(reservationId) = False Then
            Return False
        End If
        ' True only for a known reservation whose t is not earlier than the local DateTime.Now.
        Return x(reservationId).t >= DateTime.Now
    End Function

    Public Sub Ye7p(value As Integer, state As Boolean)
        N.o = value
        N.l = state
        k.Clear()
        ' Both fields are set before Ws8w runs, so it sees the new value and state together.
        Ws8w()
    End Sub


    Public Function s8HG(elevatorId As Integer) As String
        Dim report As New StringBuilder()
        report.AppendLine($"Usage Statistics for Elevator {elevatorId}")
        report.AppendLine($"Reservations: {At56(elevatorId)}")
        ' F2 prints two decimals with the current culture's separator, so 37.5 becomes "37.50".
        report.AppendLine($"Usage: {Br91(elevatorId):F2}%")
        Return report.ToString()
    End Function

    Public Function Da53() As Boolean
        Return Hq4j().Any()
    End Function

    Public Sub Zz85(recordId As Integer, description As String)
        For index As Integer = 0 To maintenanceRecords.Count - 1
            If maintenanceRecords(index).L = recordId Then
                Dim r = maintenanceRecords(index)
                r.J = description
                ' Same copy and write-back rule as above. Only the first record whose L matches is
                ' changed.
                maintenanceRecords(index) = r
                Exit For
            End If
        Next
    End Sub

    Public Function Wq72(userName As String) As Integer
        Return Kx9i(userName).Count
    End Function

    Public Function p5D6(elevatorId As Integer) As Boolean
        Return Si3p(elevatorId).N
    End Function

    Public Function Kg23() As String
        Dim report As New StringBuilder()
        report.AppendLine("System Usage Report")
        For Each elevator In k
            report.AppendLine($"Elevator {elevator.L}: {Br91(elevator.L):F2}%")
        Next

        Return report.ToString()
    End Function

    Public Function Xp76(userName As String, time As DateTime) As Boolean
        For Each reservation In Kx9i(userName)
            ' Exact DateTime equality, ticks included. A time that differs by one tick does not
            ' match.
            If reservation.t = time Then

                Return True
            End If
        Next

        Return False
    End Function

    Public Sub Fz0d()
        ' The relative path resolves against the current working directory, and any existing file
        ' there is overwritten.
        File.WriteAllText("status_report.txt", Kj18())
    End Sub

    Public Function b3DS() As Integer
        Dim count As Integer = maintenanceRecords.Count

        Return count
    End Function

    Public Function Qz40() As Boolean
        ' Strict comparison, so a result of exactly 80 returns False.
        Return e8AN() < 80
    End Function

    ''' <summary>
    ''' Does nothing when the reservation id is unknown, d8F5 rejects the elevator, or
    ''' IsBlockAvailable reports the slot taken. The caller gets no signal in any of these cases.
    ''' </summary>
    Public Sub o0F8(reservationId As Integer, elevatorId As Integer)
        If x.ContainsKey(reservationId) Then
            Dim isValid As Boolean = d8F5(elevatorId)
            If isValid Then
                Dim reservation As Aj74 = x(reservationId)
                Dim isAvailable As Boolean = IsBlockAvailable(elevatorId, reservation.t)
                If isAvailable Then
                    ReleaseSlot(reservation.Q, reservation.t)
                    ' Release the old elevator before this line. Once Q is overwritten, the
                    ' reservation no longer holds the previous elevator id.
                    reservation.Q = elevatorId
                    ' The reservation is copied out, changed and stored back, so the new Q reaches
                    ' the dictionary even if Aj74 is a structure.
                    x(reservationId) = reservation
                    ReserveSlot(elevatorId, reservation.t)
                End If
            End If
        End If
    End Sub

    Public Function d0D4() As Integer
        If N.l Then

            Return 1
        End If
        Return 0
    End Function

    Public Function o6KZ(reservationId As Integer, userName As String) As Boolean
        If x.ContainsKey(reservationId) = False Then
            Return False
        End If
        Return x(reservationId).V = userName
    End Function

    Public Function Nb59() As String
        Dim report As New StringBuilder()
        report.AppendLine("User Access Report")
        ' Dictionary enumeration order is not guaranteed, so line order in this report can vary.
        For Each user In co
            report.AppendLine($"User: {user.Key}, Access Level: {user.Value}")
        Next
        Return report.ToString()
    End Function

    Public Function Zd5b() As Boolean
        Return k.Any(AddressOf n7PA)
    End Function

    ' An elevator under maintenance.
    Private Function n7PA(elevator As Wa94) As Boolean
        Return elevator.N
    End Function

    Public Sub g7JD(text As String)
        Ky84(text)
    End Sub

    Public Function i8TM(reservationId As Integer) As Integer
        If x.ContainsKey(reservationId) = False Then
            ' Unknown ids give 0, which looks the same as an elevator id of 0.
            Return 0
        End If
        Return x(reservationId).Q
    End Function

    Public Function Cg3x(elevatorId As Integer) As List(Of Integer)
        Dim conflicts As New List(Of Integer)
        For Each reservation In x.Values
            If reservation.Q = elevatorId Then
                If k2H5(elevatorId, reservation.t, reservation.B) Then
                    conflicts.Add(reservation.B)
                End If
            End If
        Next

        Return conflicts
    End Function

    Public Function Xg95(elevatorId As Integer) As String
        Dim report As New StringBuilder()
        report.AppendLine($"Conflict Report for Elevator {elevatorId}")
        For Each conflict In Cg3x(elevatorId)
            report.AppendLine($"Conflict found for Reservation ID: {conflict}")
        Next

        Return report.ToString()
    End Function

    Public Function r6SY() As Boolean
        Return x.Values.Any(AddressOf Xc1n.cs.b4SW)
    End Function

    Public Sub Mt58(recordId As Integer, dateValue As DateTime)
        For index As Integer = 0 To maintenanceRecords.Count - 1
            If maintenanceRecords(index).L = recordId Then
                Dim r = maintenanceRecords(index)
                r.k = dateValue
                ' Only the first matching record gets the new date. An unknown id leaves the list
                ' unchanged.
                maintenanceRecords(index) = r
                Exit For
            End If
        Next
    End Sub

    Public Function Ho92() As String
        Dim report As New StringBuilder()
        report.AppendLine("System Uptime Statistics")

        ' TotalHours is fractional, so 90 minutes prints as "1.50 hours".
        report.AppendLine($"Total Uptime: {Gs41().TotalHours:F2} hours")
        report.AppendLine($"Current Status: {If(N.h, "Online", "Offline")}")
        Return report.ToString()
    End Function

    Public Function s2FG(userName As String) As Boolean
        Return co.ContainsKey(userName)
    End Function

    Public Sub w8W5(state As Boolean)
        For Each elevator In k.ToList()
            Yo4d(elevator.L, state)
        Next
    End Sub

    Public Function Cp8d(reservationId As Integer) As Integer
        If x.ContainsKey(reservationId) = False Then
            ' Unknown ids give 0, which looks the same as a stored value of 0.
            Return 0
        End If
        Return x(reservationId).o
    End Function

    Public Function o8P1() As Boolean
        ' A positive r4EP wins. Only when it is zero or less does the N.l flag decide.
        Return If(r4EP() > 0, True, N.l)
    End Function

End Class
