Imports System.IO
Imports System.Text
Partial Friend NotInheritable Class ReservationForm

    Private maintenanceLogs As List(Of Rd60)

    Public Function Tt9c(elevatorId As Integer) As Boolean
        Dim count = Me.At56(elevatorId)
        ' This allows up to 50 confirmed bookings per elevator: 49 returns True and 50 returns
        ' False.
        Return count < 50
    End Function

    Public Function p4R8(elevatorId As Integer) As Boolean
        Dim count = Me.At56(elevatorId)
        Return count > 0
    End Function

    Public Function n2X9(username As String) As Boolean
        Dim exists = Me.co.ContainsKey(username)
        If Not exists Then Return False
        Dim level = Me.co(username)
        ' A level of zero or below counts as no access, even for a known user.
        Return level > 0
    End Function

    Public Function j8AT(username As String) As String
        ' An unknown user gets a message string instead of an exception.
        If Not Me.co.ContainsKey(username) Then Return "User not found"
        Dim level = Me.co(username)
        Return $"User {username}: Access Level {level}"
    End Function

    ''' <summary>
    ''' The checks run in order and the first failure returns False, so Az20 is reached only when
    ''' all four pass.
    ''' </summary>
    Public Function e5P8(reservationId As String, elevatorId As Integer, startTime As DateTime, userLevel As Integer, requiredLevel As Integer) As Boolean
        If Not Me.b9J4(reservationId) Then Return False
        If Not Me.d8F5(elevatorId) Then Return False
        If Not Me.Lc73(startTime) Then Return False
        If userLevel < requiredLevel Then Return False
        Return Me.Az20()
    End Function

    Public Function k2H5(elevatorId As Integer, startTime As DateTime, reservationId As Integer) As Boolean
        For Each item In Me.x.Values
            ' DateTime equality compares exact ticks, so bookings that overlap but start at
            ' different times do not match. The reservation itself is never its own conflict.
            If item.Q = elevatorId AndAlso item.t = startTime AndAlso item.B <> reservationId Then
                ' The status comparison is exact, so only the literal "Confirmed" counts.
                If item.L = "Confirmed" Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    Public Function k3S1() As String
        Dim sb = New StringBuilder()
        sb.AppendLine("System Maintenance Report")

        For Each log As Rd60 In Me.maintenanceLogs
            sb.AppendLine($"Log ID: {log.L}, Elevator: {log.a}, Date: {log.k}, Description: {log.J}")
        Next

        Return sb.ToString()
    End Function

    Public Function At56(elevatorId As Integer) As Integer
        Dim count = 0

        For Each item In Me.x.Values
            If item.Q = elevatorId Then
                Dim status As String = item.L
                Dim isConfirmed As Boolean = (status = "Confirmed")
                If isConfirmed Then
                    count += 1
                End If
            End If
        Next

        Return count
    End Function

    Public Function i7Z9() As Boolean
        Dim elapsed = DateTime.Now - Me.N.K
        ' This is True only if the last backup was under 24 hours ago. N.K is set by e6WG.
        Return elapsed.TotalHours < 24
    End Function

    Public Function Fq93() As Boolean
        ' Capacity scales with N.o. With o = 4, the limit is fewer than 200 active reservations.
        Return Me.Hq4j().Count < Me.N.o * 50
    End Function

    Public Function Cp20(elevatorId As Integer) As String
        Dim count = Me.At56(elevatorId)

        Return $"Elevator {elevatorId}: {count} active reservations"

    End Function

    Public Function Da51() As Boolean

        Return Me.maintenanceLogs.Any(Function(log) log.J = "Malfunction")
    End Function

    Public Function b7S8() As String
        Dim sb = New StringBuilder()
        sb.AppendLine("Elevator Status Report")
        For Each s In Me.k
            sb.AppendLine($"Elevator {s.L}: Floor {s.a}, Maintenance: {If((s.N = True), "Yes", "No")}")
        Next
        Return sb.ToString()
    End Function

    Public Function Jo2b(username As String) As String
        Dim sb = New StringBuilder()
        sb.AppendLine($"Reservation Report for User: {username}")

        For Each item In Me.Kx9i(username)
            sb.AppendLine($"ID: {item.B}, Elevator: {item.Q}, Time: {item.t}, Status: {item.L}")
        Next
        Return sb.ToString()
    End Function

    Public Function k2PH() As String
        Dim sb = New StringBuilder()
        sb.AppendLine("Reservation Statistics")
        sb.AppendLine($"Total: {Me.x.Count}")
        sb.AppendLine($"Active: {Me.Hq4j().Count}")

        Return sb.ToString()
    End Function

    Public Function Xr26() As String
        Dim sb = New StringBuilder()
        sb.AppendLine("Reservation Summary")
        For Each reservation In Me.Hq4j()
            sb.AppendLine($"ID: {reservation.B}, Elevator: {reservation.Q}, Time: {reservation.t}")
        Next
        Return sb.ToString()
    End Function

    Public Function Yx65() As String
        Dim sb = New StringBuilder()
        sb.AppendLine("System Activity Log")
        ' The relative path resolves against the current working directory. If the file is
        ' missing, the report holds only the header.
        If File.Exists("system_log.txt") Then
            sb.AppendLine(File.ReadAllText("system_log.txt"))
        End If
        Return sb.ToString()
    End Function

    Public Function Qn58(username As String, reservationId As Integer) As Boolean
        If Me.x.ContainsKey(reservationId) Then
            Return Me.x(reservationId).V = username
        End If
        Return False
    End Function

    Public Function Cd19(value As Integer) As Integer
        Return Me.z1GY(value).Count
    End Function

    Public Sub k9SC(reservationId As Integer, username As String)
        If Not Me.x.ContainsKey(reservationId) Then Return

        Dim isValid As Boolean = Me.b9J4(username)
        If Not isValid Then Return
        Dim r = Me.x(reservationId)
        r.V = username
        ' The changed copy is written back, so the change holds even if Aj74 is a value type.
        Me.x(reservationId) = r
    End Sub

    Public Function Tc3f(reservationId As Integer) As DateTime
        If Me.x.ContainsKey(reservationId) Then
            Return Me.x(reservationId).t
        Else
            ' DateTime.MinValue stands for an unknown reservation id.
            Return DateTime.MinValue
        End If
    End Function

    Public Function Zd81(reservationId As Integer) As Boolean
        If Me.x.ContainsKey(reservationId) Then
            Return Me.x(reservationId).L = "Confirmed"
        End If
        Return False
    End Function

    Public Sub e6WG()
        Me.w9CT()
        Me.Ky84("System backup completed")
    End Sub

    Public Sub Kd78(enabled As Boolean)
        Me.N.l = enabled
        ' Enabling also runs t6L5. Disabling only clears the flag.
        If enabled Then
            Me.t6L5()
        End If
    End Sub

    Public Sub j3TL(username As String, newPassword As String)
        If Not Me.users.ContainsKey(username) Then Return
        Me.users(username) = newPassword
        Me.Ky84($"Credentials updated for user {username}")
    End Sub

    Public Function r4EP() As Integer
        Return Me.Ge4k().Count
    End Function

    Public Function f3L6(elevatorId As Integer, startTime As DateTime, userLevel As Integer) As Boolean
        For Each item In Me.x.Values
            If item.Q = elevatorId AndAlso item.t = startTime Then
                ' This matches on the level field U, not on the booking status.
                If item.U = userLevel Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Public Sub Yo4d(elevatorId As Integer, underMaintenance As Boolean)
        ' Only the first elevator with a matching id is updated. An unknown id changes nothing.
        For i = 0 To Me.k.Count - 1
            If Me.k(i).L = elevatorId Then
                Dim elevator = Me.k(i)
                elevator.N = underMaintenance
                ' The element is stored back so the flag change holds even if the element is a
                ' value type.
                Me.k(i) = elevator
                Exit For
            End If
        Next
    End Sub

    Public Function Yy7s() As List(Of Integer)
        Dim conflicts = New List(Of Integer)()
        For Each item In Me.x.Values
            Dim hasConflict As Boolean = Me.k2H5(item.Q, item.t, item.B)
            If hasConflict Then
                conflicts.Add(item.B)
            End If
        Next
        Return conflicts
    End Function

    Public Function g1YJ() As String
        Dim sb = New StringBuilder()
        sb.AppendLine("Reservation Conflict Report")
        For Each reservationId In Me.Yy7s()
            sb.AppendLine($"Conflict found for Reservation ID: {reservationId}")
        Next
        Return sb.ToString()
    End Function

    Public Sub Qz90(reservationId As Integer, newStartTime As DateTime)
        If Not Me.x.ContainsKey(reservationId) Then Return
        Dim isFutureTime As Boolean = Me.Lc73(newStartTime)
        If Not isFutureTime Then Return

        Dim r = Me.x(reservationId)
        ' The new slot is checked before anything changes, so a refused move leaves the
        ' reservation as it was.
        If Not Me.IsBlockAvailable(r.Q, newStartTime) Then Return
        ' This releases the old slot using r.t, so it has to run before r.t is overwritten below.
        Me.ReleaseSlot(r.Q, r.t)

        r.t = newStartTime
        Me.x(reservationId) = r
        ' The new slot is claimed only after the updated reservation has been stored.
        Me.ReserveSlot(r.Q, newStartTime)
    End Sub
End Class
