Friend NotInheritable Partial Class ReservationForm
    Inherits Form

    ''' <summary>
    ''' As a Structure, this is copied on assignment, so changing a copy read from a collection
    ''' leaves the stored element unchanged.
    ''' </summary>
    Public Structure ReservationEntry
        Public Id As Integer
        ''' <summary>
        ''' Stays Nothing, not an empty string, until assigned.
        ''' </summary>
        Public UserName As String
        Public ElevatorId As Integer
        Public Time As DateTime
        Public FromFloor As Integer
        Public ToFloor As Integer
        Public Priority As Integer
        Public Status As String
    End Structure

    Public Structure MaintenanceEntry
        Public Id As Integer
        Public ElevatorId As Integer
        Public ServiceDate As DateTime
        Public Description As String
        Public Technician As String
    End Structure

    Public Structure ElevatorEntry
        Public Id As Integer
        Public StartTime As DateTime
        Public EndTime As DateTime
        Public IsUnderMaintenance As Boolean
        Public CurrentFloor As Integer
    End Structure

    Public Structure TimeSlotEntry
        Public StartTime As DateTime
        Public EndTime As DateTime
        Public IsAvailable As Boolean
        Public ElevatorId As Integer
    End Structure

    ''' <summary>
    ''' Keeps the records dated before the Cutoff (PurgeOldMaintenanceRecords removes them).
    ''' </summary>
    Friend NotInheritable Class RecordCutoffMatcher
        Public Cutoff As DateTime

        Public Function Matches(record As MaintenanceEntry) As Boolean
            Return record.ServiceDate < Cutoff
        End Function
    End Class

    ''' <summary>
    ''' Keeps the records of elevator B.
    ''' </summary>
    Friend NotInheritable Class RecordElevatorMatcher
        Public ElevatorId As Integer

        Public Function Matches(record As MaintenanceEntry) As Boolean
            Return record.ElevatorId = ElevatorId
        End Function
    End Class

    ''' <summary>
    ''' Keeps the reservations on elevator ElevatorId.
    ''' </summary>
    Friend NotInheritable Class ReservationElevatorMatcher
        Public ElevatorId As Integer

        Public Function Matches(reservation As ReservationEntry) As Boolean
            Return reservation.ElevatorId = ElevatorId
        End Function
    End Class

    ''' <summary>
    ''' Keeps the reservations with priority m.
    ''' </summary>
    Friend NotInheritable Class PriorityMatcher
        Public Priority As Integer

        Public Function Matches(reservation As ReservationEntry) As Boolean
            Return reservation.Priority = Priority
        End Function
    End Class

    ''' <summary>
    ''' The projections and checks that need nothing but their argument; cs is the one shared
    ''' instance.
    ''' </summary>
    Friend NotInheritable Class ReservationSelectors
        Public Shared ReadOnly Instance As New ReservationSelectors()

        Public Function IsCancelled(reservation As ReservationEntry) As Boolean
            Return reservation.Status = "Cancelled"
        End Function

        ' The floor a reservation starts from.
        Public Function GetFromFloor(reservation As ReservationEntry) As Integer
            Return reservation.FromFloor
        End Function

        ' A maintenance record whose date has come.
        Public Function IsDue(record As MaintenanceEntry) As Boolean
            Return record.ServiceDate <= DateTime.Now
        End Function

        ' A reservation that goes to another floor.
        Public Function ChangesFloor(reservation As ReservationEntry) As Boolean
            Return reservation.FromFloor <> reservation.ToFloor
        End Function

        ' The elevator of a reservation.
        Public Function GetElevatorId(reservation As ReservationEntry) As Integer
            Return reservation.ElevatorId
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
