Friend NotInheritable Partial Class ReservationForm
    Inherits Form

    ''' <summary>
    ''' As a Structure, this is copied on assignment, so changing a copy read from a collection
    ''' leaves the stored element unchanged.
    ''' </summary>
    Public Structure ReservationEntry
        Public B As Integer
        ''' <summary>
        ''' Stays Nothing, not an empty string, until assigned.
        ''' </summary>
        Public V As String
        Public Q As Integer
        Public t As DateTime
        Public o As Integer
        Public R As Integer
        Public U As Integer
        Public L As String
    End Structure

    Public Structure MaintenanceEntry
        Public L As Integer
        Public a As Integer
        Public k As DateTime
        Public J As String
        Public Technician As String
    End Structure

    Public Structure ElevatorEntry
        Public L As Integer
        Public k As DateTime
        Public X As DateTime
        Public N As Boolean
        Public a As Integer
    End Structure

    Public Structure TimeSlotEntry
        Public X As DateTime
        Public w As DateTime
        Public v As Boolean
        Public Y As Integer
    End Structure

    ''' <summary>
    ''' Keeps the records dated before the cutoff I (PurgeOldMaintenanceRecords removes them).
    ''' </summary>
    Friend NotInheritable Class RecordCutoffMatcher
        Public I As DateTime

        Public Function Matches(record As MaintenanceEntry) As Boolean
            Return record.k < I
        End Function
    End Class

    ''' <summary>
    ''' Keeps the records of elevator B.
    ''' </summary>
    Friend NotInheritable Class RecordElevatorMatcher
        Public B As Integer

        Public Function Matches(record As MaintenanceEntry) As Boolean
            Return record.a = B
        End Function
    End Class

    ''' <summary>
    ''' Keeps the reservations on elevator L.
    ''' </summary>
    Friend NotInheritable Class ReservationElevatorMatcher
        Public L As Integer

        Public Function Matches(reservation As ReservationEntry) As Boolean
            Return reservation.Q = L
        End Function
    End Class

    ''' <summary>
    ''' Keeps the reservations with priority m.
    ''' </summary>
    Friend NotInheritable Class PriorityMatcher
        Public m As Integer

        Public Function Matches(reservation As ReservationEntry) As Boolean
            Return reservation.U = m
        End Function
    End Class

    ''' <summary>
    ''' The projections and checks that need nothing but their argument; cs is the one shared
    ''' instance.
    ''' </summary>
    Friend NotInheritable Class ReservationSelectors
        Public Shared ReadOnly cs As New ReservationSelectors()

        Public Function IsCancelled(reservation As ReservationEntry) As Boolean
            Return reservation.L = "Cancelled"
        End Function

        ' The floor a reservation starts from.
        Public Function GetFromFloor(reservation As ReservationEntry) As Integer
            Return reservation.o
        End Function

        ' A maintenance record whose date has come.
        Public Function IsDue(record As MaintenanceEntry) As Boolean
            Return record.k <= DateTime.Now
        End Function

        ' A reservation that goes to another floor.
        Public Function ChangesFloor(reservation As ReservationEntry) As Boolean
            Return reservation.o <> reservation.R
        End Function

        ' The elevator of a reservation.
        Public Function GetElevatorId(reservation As ReservationEntry) As Integer
            Return reservation.Q
        End Function
    End Class

    ' Arrays that only their own updates read; nothing else uses their values.
    Friend NotInheritable Class Mj93XsN
        Public Shared g(397) As Byte
    End Class

    Friend NotInheritable Class Bi28
        Public Shared w(150) As Integer
    End Class

    Friend NotInheritable Class Jk15
        Friend NotInheritable Class d0JSf97
            Public Shared Y(425) As Char
        End Class
    End Class

End Class
